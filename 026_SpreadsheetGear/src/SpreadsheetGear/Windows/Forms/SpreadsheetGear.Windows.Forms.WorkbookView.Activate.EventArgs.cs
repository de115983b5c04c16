/*
 * Holds a settable caption, message and handled flag for a workbook view event, built from a job
 * and view passed to the base class.
 */
namespace SpreadsheetGear.Windows.Forms
{
	public partial class ShowErrorEventArgs : WorkbookViewEventArgs
	{
		internal ShowErrorEventArgs(UIJob uiJob, WorkbookView workbookView) : base(uiJob, workbookView)
		{

		}

		public string Caption
		{
			// A null caption is stored as given but read back as an empty string.
			get
			{
				if (_caption != null)
				{
					return _caption;
				}
				else
				{
					return "";
				}
			}
			set
			{
				_caption = value;
			}
		}

		public bool Handled
		{
			get
			{
				return _handled;
			}
			set
			{
				_handled = value;
			}
		}

		public string Message
		{
			get
			{
				// Null maps to an empty string here too.
				if (_message != null)
				{
					return _message;
				}
				else
				{
					return "";
				}
			}
			set
			{
				_message = value;
			}
		}
	}
}
