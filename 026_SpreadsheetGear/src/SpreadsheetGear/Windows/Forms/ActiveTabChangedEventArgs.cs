using SpreadsheetGear;

#region Using Directives

#endregion

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// Provides event information for <see cref="WorkbookView.ActiveTabChanged">WorkbookView.ActiveTabChanged</see> events.
	/// </summary>
	public class ActiveTabChangedEventArgs : WorkbookViewEventArgs
	{
		#region Constructor / Destructor

		/// <summary>
		/// Passing to the base constructor makes the given view the job's current view until this
		/// instance is disposed, so handlers read state through that view.
		/// </summary>
		internal ActiveTabChangedEventArgs(
			UIJobBase uiJob,
			WorkbookView workbookView,
			ISheet sheet,
			int activeTabIndex)
			: base(uiJob, workbookView)
		{
			_sheet = sheet;
			// Stored as given, with no range check against the workbook's sheet count.
			_activeTabIndex = activeTabIndex;
		}
		#endregion
		
		#region Public Properties
		
		/// <summary>
		/// Returns the newly active <see cref="ISheet">ISheet</see>.
		/// </summary>
		public ISheet Sheet 
		{
			get {return _sheet;}
		}
		
		/// <summary>
		/// Returns the tab index of the newly active <see cref="ISheet">ISheet</see>.
		/// </summary>
		public int TabIndex 
		{
			get {return _activeTabIndex;}
		}

		#endregion
		
		#region Private Variables
		
		private ISheet _sheet;
		private int _activeTabIndex;
		
		#endregion
	}
}
