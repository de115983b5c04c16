/*
 * Wraps a WorkbookSetUIManager built for the given workbook set and registers this object as its
 * control provider, so shape control requests reach the overridable CreateCustomControl.
 */
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

namespace SpreadsheetGear.Windows.Forms
{
	public partial class UIManager: global::ICustomControlProvider
	{
		/// <summary>
		/// Returns null unless a subclass overrides it.
		/// </summary>
		public virtual Control CreateCustomControl(IShape shape)
		{
			return null;
		}

		protected UIManager(IWorkbookSet workbookSet)
		{
			_uiManager = global::WorkbookSetUIManager.Create(workbookSet);
			_uiManager.SetCustomControlProvider((global::ICustomControlProvider)this);
		}

		/// <summary>
		/// Forwards to the virtual method so subclass overrides answer these requests.
		/// </summary>
		object global::ICustomControlProvider.CreateControl(global::SpreadsheetGear.Shapes.IShape shape)
		{
			return CreateCustomControl(shape);
		}
	}
}
