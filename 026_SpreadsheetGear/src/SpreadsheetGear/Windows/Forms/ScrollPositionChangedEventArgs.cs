using System;

using SpreadsheetGear;
using SpreadsheetGear.Drawing;

#region Using Directives

#endregion

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// Provides event information for <see cref="WorkbookView.ScrollPositionChanged">WorkbookView.ScrollPositionChanged</see> events.
	/// </summary>
	public class ScrollPositionChangedEventArgs : EventArgs
	{
		/// <summary>
		/// Carries no position data; handlers must read the scroll position from the view itself.
		/// </summary>
		internal ScrollPositionChangedEventArgs() {}
	}		
}
