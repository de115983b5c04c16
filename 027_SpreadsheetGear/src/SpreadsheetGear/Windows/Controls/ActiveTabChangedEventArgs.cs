namespace SpreadsheetGear.Windows.Controls
{
	/// <summary>
	/// Provides information and raises events after the currently active worksheet tab has changed.
	/// </summary>
	public class ActiveTabChangedEventArgs : WorkbookViewEventArgs
	{
		ISheet _sheet;
		/// <summary>
		/// Holds the tab position passed in at construction.
		/// </summary>
		int _activeTabIndex;

		/// <summary>
		/// Internal so that only the view raises this event; the view goes to the base class, and the
		/// sheet and index are stored as given without checks.
		/// </summary>
		internal ActiveTabChangedEventArgs(WorkbookView workbookView, ISheet sheet, int activeTabIndex) : base(workbookView)
		{
			_sheet = sheet;
			_activeTabIndex = activeTabIndex;
		}

		/// <summary>
		/// The activated worksheet.
		/// </summary>
		public ISheet Sheet
		{
			get
			{
				return _sheet;
			}
		}

		/// <summary>
		/// The index of the worksheet that has been activated.
		/// </summary>
		public int TabIndex
		{
			get
			{
				return _activeTabIndex;
			}
		}
	}
}
