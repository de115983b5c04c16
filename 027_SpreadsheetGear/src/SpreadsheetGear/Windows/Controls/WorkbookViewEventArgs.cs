// The event information of the WPF WorkbookView (written for this build: the library's own event
// classes rest on the missing UI-job internals; ActiveTabChangedEventArgs is 027's own).
using System;

namespace SpreadsheetGear.Windows.Controls
{
	/// <summary>
	/// The base of the information of all <see cref="WorkbookView"/> events: the view raising it.
	/// </summary>
	public class WorkbookViewEventArgs : EventArgs
	{
		internal WorkbookViewEventArgs(WorkbookView workbookView)
		{
			WorkbookView = workbookView;
		}

		public WorkbookView WorkbookView { get; }
	}

	/// <summary>
	/// Raised before a cell edit starts; setting Cancel keeps the cell from being edited.
	/// </summary>
	public class CellBeginEditEventArgs : WorkbookViewEventArgs
	{
		internal CellBeginEditEventArgs(WorkbookView workbookView, IRange activeCell) : base(workbookView)
		{
			ActiveCell = activeCell;
		}

		public IRange ActiveCell { get; }
		public bool Cancel { get; set; }
	}

	/// <summary>
	/// Raised when an edit is entered, before the entry goes into the cell; setting Cancel keeps
	/// the cell as it was, and a changed Entry is what goes in.
	/// </summary>
	public class CellEndEditEventArgs : WorkbookViewEventArgs
	{
		internal CellEndEditEventArgs(WorkbookView workbookView, IRange activeCell, string entry) : base(workbookView)
		{
			ActiveCell = activeCell;
			Entry = entry;
		}

		public IRange ActiveCell { get; }
		public string Entry { get; set; }
		public bool Cancel { get; set; }
	}

	/// <summary>
	/// Raised after the view has changed cells of the workbook.
	/// </summary>
	public class RangeChangedEventArgs : WorkbookViewEventArgs
	{
		internal RangeChangedEventArgs(WorkbookView workbookView, IRange range) : base(workbookView)
		{
			Range = range;
		}

		public IRange Range { get; }
	}

	/// <summary>
	/// Raised before the selection changes; setting Cancel keeps the old selection.
	/// </summary>
	public class RangeSelectionChangingEventArgs : WorkbookViewEventArgs
	{
		internal RangeSelectionChangingEventArgs(WorkbookView workbookView, IRange rangeSelection) : base(workbookView)
		{
			RangeSelection = rangeSelection;
		}

		public IRange RangeSelection { get; }
		public bool Cancel { get; set; }
	}

	/// <summary>
	/// Raised after the selected range or the active cell has changed.
	/// </summary>
	public class RangeSelectionChangedEventArgs : WorkbookViewEventArgs
	{
		internal RangeSelectionChangedEventArgs(WorkbookView workbookView, IRange rangeSelection) : base(workbookView)
		{
			RangeSelection = rangeSelection;
		}

		public IRange RangeSelection { get; }
	}

	/// <summary>
	/// Raised after the view's workbook set has calculated.
	/// </summary>
	public class CalculateEventArgs : WorkbookViewEventArgs
	{
		internal CalculateEventArgs(WorkbookView workbookView) : base(workbookView)
		{
		}
	}

	/// <summary>
	/// Raised before the view shows an error; setting Handled stops the view's own message.
	/// </summary>
	public class ShowErrorEventArgs : WorkbookViewEventArgs
	{
		internal ShowErrorEventArgs(WorkbookView workbookView, string caption, string message) : base(workbookView)
		{
			_caption = caption;
			_message = message;
		}

		public string Caption
		{
			get { return _caption ?? ""; }
			set { _caption = value; }
		}

		public string Message
		{
			get { return _message ?? ""; }
			set { _message = value; }
		}

		public bool Handled { get; set; }

		private string _caption, _message;
	}
}
