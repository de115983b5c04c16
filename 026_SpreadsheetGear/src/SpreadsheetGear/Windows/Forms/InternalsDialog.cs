/*
 * Creates, parents and shows the Windows Forms dialogs and the workbook designer for a UIManager.
 * Init must supply that UIManager before any other instance member runs, because the command
 * manager and the workbook set are both read through it. The static constructor registers every
 * dialog and explorer type with TypeRegistry once, before the class is first used. Helper methods
 * find the owner window or explorer host by walking the control tree. The save-as path sends the
 * file dialog's confirmation back through the command manager, so a failed save cancels that
 * confirmation.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Windows.Forms;

using SG = SpreadsheetGear;
using SGC = SpreadsheetGear.Commands;
using SGWF = SpreadsheetGear.Windows.Forms;

namespace SpreadsheetGear.Windows.Forms
{
	class InternalsDialog
	{
		internal void Init(UIManager uiManager)
		{
			this.uiManager = uiManager;
		}

		static InternalsDialog()
		{
			TypeRegistry.Register(typeof(AboutDialog));
			TypeRegistry.Register(typeof(AutoFilterCustomDialog));
			TypeRegistry.Register(typeof(AutoFilterTop10Dialog));
			TypeRegistry.Register(typeof(AutoShapeDialog));
			TypeRegistry.Register(typeof(ColumnWidthDialog));
			TypeRegistry.Register(typeof(DataSeriesDialog));
			TypeRegistry.Register(typeof(DeleteCellsDialog));
			TypeRegistry.Register(typeof(FindReplaceDialog));
			TypeRegistry.Register(typeof(GoalSeekDialog));
			TypeRegistry.Register(typeof(GotoDialog));
			TypeRegistry.Register(typeof(GroupDialog));
			TypeRegistry.Register(typeof(InsertCellsDialog));
			TypeRegistry.Register(typeof(OptionsDialog));
			TypeRegistry.Register(typeof(TextFileImportWizardDialog));
			TypeRegistry.Register(typeof(PasteSpecialDialog));
			TypeRegistry.Register(typeof(RowHeightDialog));
			TypeRegistry.Register(typeof(SheetProtectionDialog));
			TypeRegistry.Register(typeof(StandardWidthDialog));
			TypeRegistry.Register(typeof(SubtotalDialog));
			TypeRegistry.Register(typeof(UngroupDialog));

			TypeRegistry.Register(typeof(RangeExplorer));
			TypeRegistry.Register(typeof(ChartExplorer));
			TypeRegistry.Register(typeof(ShapeExplorer));
			TypeRegistry.Register(typeof(SortExplorer));
			TypeRegistry.Register(typeof(WorkbookExplorer));
		}

		#region CommandManager
		SGC.CommandManager CommandManager => UIManager.CommandManager;
		#endregion

		#region UIManager
		UIManager UIManager => uiManager;
		IWorkbookSet WorkbookSet => ((IUIManagerServices)UIManager).WorkbookSet;
		#endregion

		/// <summary>
		/// Walks from the given control up through its parents and, at each level, scans only the
		/// direct children for an ExplorerHost, returning the first one found; the starting control
		/// itself is never tested. Returns null when value is not a Control or when no level has
		/// one.
		/// </summary>
		internal ExplorerHost GetExplorerHost(object value)
		{
			Control control = value as Control;
			while (control != null)
			{
				Control.ControlCollection controls = control.Controls;
				for (int i = 0; i < controls.Count; i++)
				{
					Control c = controls[i];
					if (c is ExplorerHost)
						return (ExplorerHost)c;
				}
				control = control.Parent;
			}
			return null;
		}

		/// <summary>
		/// For a Control, prefers its top-level control. A control that is not yet on a form has
		/// none, so the method climbs to the nearest WorkbookView or to the root of the parent
		/// chain. Other objects are used directly if they are windows, and are otherwise looked up
		/// as UI objects; null input gives null.
		/// </summary>
		internal IWin32Window DialogParent(object control)
		{
			IWin32Window parent = null;
			if (control != null)
			{
				Control c = control as Control;
				if (c != null)
				{
					parent = c.TopLevelControl;
					if (parent == null)
					{
						while (!(c is WorkbookView) && c.Parent != null)
							c = c.Parent;
						parent = c;
					}
				}
				else
				{
					parent = control as IWin32Window;
					if (parent == null)
						parent = UIManager.Internals.GetIUIObject(control) as IWin32Window;
				}
			}
			return parent;
		}

		internal MessageDialogResult CheckFileFormatChangeDialog(SaveAsRequest request)
		{
			IWorkbook workbook = request.Workbook;
			string fileName = workbook.Name;
			FileFormat fileFormat = workbook.FileFormat;
			return DialogHelper.CheckFileFormatChange(SaveFileDialogCancel, fileName, fileFormat, request);
		}

		/// <summary>
		/// Handles the save dialog's cancelable event. The dialog's Tag must hold the
		/// SaveAsRequest, and the chosen filter index selects the file format. If executing the
		/// save-as command fails, Cancel is set so the dialog's result is not accepted.
		/// </summary>
		void SaveFileDialogCancel(object sender, CancelEventArgs e)
		{
			SaveFileDialog sfd = (SaveFileDialog)sender;
			SaveAsRequest request = (SaveAsRequest)sfd.Tag;
			IWorkbook workbook = request.Workbook;
			FileFormat FileFormat = SaveFileDialogExtensions.FileFormatForIndex(sfd.FilterIndex);
			string FileName = sfd.FileName;
			bool saveCopy = request.SaveCopy;
			SGC.Command command = new WorkbookCommands.WorkbookSaveAsCommand(workbook, FileFormat, FileName, saveCopy);
			if (!CommandManager.Execute(command))
				e.Cancel = true;
		}

		internal bool ShowAboutDialog(object hostControl)
		{
			AboutDialog dlg = new AboutDialog(WorkbookSet);
			return DialogHelper.ShowDialog(UIManager, hostControl, dlg) == DialogResult.OK;
		}

		/// <summary>
		/// The result and the delimiter are read before ReleaseResources. The delimiter stays null
		/// unless Finish was pressed.
		/// </summary>
		internal MessageDialogResult ShowTextFileImportWizard(CommandContext command, object dialogParent, PasswordValidator passwordValidator, string fileName, bool preventFormatChange, out string delimiter)
		{
			TextFileImportWizardDialog dlg = new TextFileImportWizardDialog(WorkbookSet);
			dlg.InitSource(fileName);
			dlg.InitDisablePreviousButton(preventFormatChange);
			dlg.InitValidator(passwordValidator, command);
			DialogHelper.ShowDialog(UIManager, dialogParent, dlg);
			MessageDialogResult messageDialogResult = dlg.GetResult();
			delimiter = (dlg.FinishPressed()) ? dlg.Delimiter() : null;
			dlg.ReleaseResources();
			return messageDialogResult;
		}

		/// <summary>
		/// Reuses the UIManager's existing designer when there is one; otherwise it creates one
		/// placed relative to the view's start location. In full-dialog mode the new designer is
		/// shown modally and returned once it closes, which skips sheet selection. After that, a
		/// hidden sheet is unhidden only if the user confirms. The window whose workbook holds the
		/// sheet, or the workbook's first window, is then brought to the front.
		/// </summary>
		internal IWorkbookDesigner NewWorkbookDesigner(CommandContext command, IWorkbookView workbookView, object owner, object selectSheetOrWorkbook,
			bool fullDialogShow = false, bool showInTaskbar = true, bool forceNew = false)
		{
			WorkbookDesigner workbookDesigner;
			IWorkbookDesignerWindow window;

			workbookDesigner = (WorkbookDesigner)((IUIManagerServices)UIManager).GetWorkbookDesigner();
			if (workbookDesigner == null)
			{
				workbookDesigner = new WorkbookDesigner(WorkbookSet);
				StartLocation startLocation = workbookView.StartLocation;
				workbookDesigner.SetRelativeStartLocation(startLocation.Row, startLocation.Column);
				workbookDesigner.ControlType = workbookView.ControlType;
				IWin32Window dialogParent = owner as IWin32Window;
				if (fullDialogShow)
				{
					if (workbookDesigner.ShowInTaskbar != showInTaskbar)
						workbookDesigner.ShowInTaskbar = showInTaskbar;
					if (dialogParent == null)
						workbookDesigner.ShowDialog();
					else
						workbookDesigner.ShowDialog(dialogParent);
					return workbookDesigner;
				}
				else if (dialogParent == null)
					workbookDesigner.Show();
				else
					workbookDesigner.Show(dialogParent);
			}

			window = null;
			if (selectSheetOrWorkbook is ISheet)
			{
				bool ok = true;
				ISheet sheet = selectSheetOrWorkbook as ISheet;
				if (sheet.Visible == SheetVisibility.Hidden)
				{
					ok = UIManager.MessageBox("The sheet will be unhidden in order to display it in the Workbook Designer.", MessageDialogButtons.OKCancel) == MessageDialogResult.OK;
					if (ok)
						sheet.Visible = SheetVisibility.Visible;
				}
				if (ok)
				{
					List<IWorkbookDesignerWindow> windows = workbookDesigner.GetWindows(sheet.Workbook);
					for (int i = 0; i < windows.Count; i++)
					{
						IWorkbookDesignerWindow wdw = windows[i];
						if (wdw.ItemWorkbook.Sheets.Contains(sheet))
						{
							// Refreshes that window's sheet tab visibilities for this sheet before
							// the window is activated.
							ResultHelper.GetResult(command, ((WorkbookHandle)wdw.WorkbookView).TabInfo.UpdateSheetVisibilities(command, sheet, true));
							window = wdw;
							break;
						}
					}
				}
			}
			else if (selectSheetOrWorkbook is IWorkbook)
				window = workbookDesigner.GetFirstWindow(selectSheetOrWorkbook as IWorkbook);
			if (window != null)
			{
				workbookDesigner.Activate();
				window.Activate();
			}
			return workbookDesigner;
		}

		/// <summary>
		/// Loads the file into a new workbook set for the current culture and shows a modal
		/// designer over it. The set's lock is held only during the load and is released even if
		/// loading throws.
		/// </summary>
		internal IWorkbookDesigner ShowWorkbookDesigner(string filename)
		{
			FormatContext.IsAppComponentLoad = true;
			IWorkbookSet workbookSet = Factory.GetWorkbookSet(CultureInfo.CurrentCulture);
			WorkbookInternal internalWorkbook = new WorkbookInternal(workbookSet);
			workbookSet.GetLock();
			try { internalWorkbook.DoLoad(filename); }
			finally { workbookSet.ReleaseLock(); }
			WorkbookDesigner workbookDesigner = new WorkbookDesigner(workbookSet) { ControlType = WorkbookDesignerControlType.SpreadsheetControl, ShowInTaskbar = false };
			workbookDesigner.ShowDialog();
			return workbookDesigner;
		}

		#region Fields
		UIManager uiManager;
		#endregion
	}
}
