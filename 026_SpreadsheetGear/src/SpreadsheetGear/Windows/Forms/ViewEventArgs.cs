// The event information of the WinForms WorkbookView (written for this build: the library's own
// WorkbookViewEventArgs and its subclasses rest on the missing UI-job internals; CellBeginEditReason
// is the one of types.cs, whose other types use obfuscated names).
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("SpreadsheetGear.Windows.Forms.Tests")]

namespace SpreadsheetGear.Windows.Forms
{
	public enum CellBeginEditReason
	{
		API,
		FormulaBar = 1,
		KeyEvent,
		MouseEvent,
	}

	/// <summary>
	/// Raised before a cell edit starts; setting Cancel keeps the cell from being edited.
	/// </summary>
	public class CellBeginEditEventArgs : CancelEventArgs
	{
		internal CellBeginEditEventArgs(IRange activeCell, CellBeginEditReason reason)
		{
			ActiveCell = activeCell;
			Reason = reason;
		}

		public IRange ActiveCell { get; }
		public CellBeginEditReason Reason { get; }
	}

	/// <summary>
	/// Raised after an edit has ended, whether it was entered or cancelled.
	/// </summary>
	public class CellEndEditEventArgs : EventArgs
	{
		internal CellEndEditEventArgs(IRange activeCell, bool cancelled)
		{
			ActiveCell = activeCell;
			Cancelled = cancelled;
		}

		public IRange ActiveCell { get; }
		public bool Cancelled { get; }
	}

	/// <summary>
	/// Raised after the view has changed cells of the workbook.
	/// </summary>
	public class RangeChangedEventArgs : EventArgs
	{
		internal RangeChangedEventArgs(IRange range)
		{
			Range = range;
		}

		public IRange Range { get; }
	}

	/// <summary>
	/// Raised after the selected range or the active cell of the view has changed.
	/// </summary>
	public class RangeSelectionChangedEventArgs : EventArgs
	{
		internal RangeSelectionChangedEventArgs(IRange rangeSelection)
		{
			RangeSelection = rangeSelection;
		}

		public IRange RangeSelection { get; }
	}
}
