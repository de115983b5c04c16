// The WinForms WorkbookDesigner, written for this build over the public SpreadsheetGear API of 024
// (the library's own MDI designer, WorkbookWindow.cs, rests on the missing UI internals): a form
// with a formula bar and a WorkbookView on a workbook set, to open, edit and save workbooks.
using System;
using System.IO;
using System.Windows.Forms;

using SGP = SpreadsheetGear.Windows.Forms.Properties;

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// A window to open, edit and save the workbooks of a workbook set.
	/// </summary>
	public class WorkbookDesigner : Form
	{
		public WorkbookDesigner()
			: this(Factory.GetWorkbookSet())
		{
		}

		public WorkbookDesigner(IWorkbookSet workbookSet)
		{
			Text = "Workbook Designer";
			_workbookView = new WorkbookView(workbookSet) { Dock = DockStyle.Fill, Name = "workbookView" };
			_formulaBar = new FormulaBar { Dock = DockStyle.Top, Name = "formulaBar" };
			_workbookView.FormulaBar = _formulaBar;

			var fileMenu = new ToolStripMenuItem("&File");
			fileMenu.DropDownItems.Add("&New", null, (s, e) => NewWorkbook());
			fileMenu.DropDownItems.Add("&Open...", null, (s, e) => OpenWorkbook(null));
			fileMenu.DropDownItems.Add("&Save", null, (s, e) => SaveWorkbook(false));
			fileMenu.DropDownItems.Add("Save &As...", null, (s, e) => SaveWorkbook(true));
			fileMenu.DropDownItems.Add(new ToolStripSeparator());
			fileMenu.DropDownItems.Add("&Close", null, (s, e) => Close());
			_recentFiles = new RecentFilesMenu((s, e) => OpenWorkbook((string)((ToolStripItem)s).Tag), fileMenu);
			_recentFiles.Init(SGP.Settings.Default.RecentFileList, SGP.Settings.Default.RecentFileListMaxEntries);
			fileMenu.DropDownOpening += (s, e) => _recentFiles.UpdateMenu(true);
			var toolsMenu = new ToolStripMenuItem("&Tools");
			toolsMenu.DropDownItems.Add("Workbook &Explorer...", null, (s, e) => new WorkbookExplorer(_workbookView.ActiveWorkbookSet) { Owner = this }.Show());
			var menu = new MenuStrip();
			menu.Items.Add(fileMenu);
			menu.Items.Add(toolsMenu);

			SuspendLayout();
			Controls.Add(_workbookView);
			Controls.Add(_formulaBar);
			Controls.Add(menu);
			MainMenuStrip = menu;
			Size = new System.Drawing.Size(800, 600);
			RestoreBounds();
			ResumeLayout(false);
			PerformLayout();
		}

		/// <summary>
		/// The view that shows the set's workbook.
		/// </summary>
		internal WorkbookView WorkbookView => _workbookView;

		private void NewWorkbook()
		{
			IWorkbookSet set = _workbookView.ActiveWorkbookSet;
			set.GetLock();
			IWorkbook workbook;
			try
			{
				workbook = set.Workbooks.Add();
			}
			finally
			{
				set.ReleaseLock();
			}
			_workbookView.ActiveWorkbook = workbook;
		}

		/// <summary>
		/// Opens a workbook into the set and shows it; with no file given, asks for one.
		/// </summary>
		private void OpenWorkbook(string fileName)
		{
			if (fileName == null)
			{
				using (var dialog = new OpenFileDialog { Filter = FileFilter })
				{
					if (dialog.ShowDialog(this) != DialogResult.OK)
						return;
					fileName = dialog.FileName;
				}
			}
			IWorkbookSet set = _workbookView.ActiveWorkbookSet;
			IWorkbook workbook;
			set.GetLock();
			try
			{
				workbook = set.Workbooks.Open(fileName);
			}
			catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is InvalidDataException || ex is ArgumentException)
			{
				_recentFiles.Remove(fileName);
				MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			finally
			{
				set.ReleaseLock();
			}
			_workbookView.ActiveWorkbook = workbook;
			RememberFile(fileName);
		}

		/// <summary>
		/// Saves the shown workbook under its name, or under one asked for when it has none yet or
		/// saveAs is set; the format follows the extension.
		/// </summary>
		private void SaveWorkbook(bool saveAs)
		{
			IWorkbook workbook = _workbookView.ActiveWorkbook;
			if (workbook == null)
				return;
			string fileName = workbook.FullName;
			if (saveAs || !Path.IsPathRooted(fileName ?? ""))
			{
				using (var dialog = new SaveFileDialog { Filter = FileFilter, FileName = Path.GetFileName(fileName ?? "") })
				{
					if (dialog.ShowDialog(this) != DialogResult.OK)
						return;
					fileName = dialog.FileName;
				}
			}
			_workbookView.GetLock();
			try
			{
				if (fileName == workbook.FullName)
					workbook.Save();
				else
					workbook.SaveAs(fileName, FormatOf(fileName));
			}
			catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
			{
				MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
				return;
			}
			finally
			{
				_workbookView.ReleaseLock();
			}
			RememberFile(fileName);
		}

		internal static FileFormat FormatOf(string fileName)
		{
			switch (Path.GetExtension(fileName).ToLowerInvariant())
			{
				case ".xlsm": return FileFormat.OpenXMLWorkbookMacroEnabled;
				case ".xls": return FileFormat.Excel8;
				default: return FileFormat.OpenXMLWorkbook;
			}
		}

		private const string FileFilter = "Excel Workbooks (*.xlsx;*.xlsm;*.xls)|*.xlsx;*.xlsm;*.xls|All Files (*.*)|*.*";

		private void RememberFile(string fileName)
		{
			_recentFiles.Set(fileName);
			SGP.Settings.Default.RecentFileList = _recentFiles.items;
		}

		/// <summary>
		/// Puts the window where it was last closed; the settings' -1 means none was saved yet.
		/// </summary>
		private void RestoreBounds()
		{
			var settings = SGP.Settings.Default;
			if (settings.WorkbookDesignerSize.Width > 0 && settings.WorkbookDesignerSize.Height > 0)
				Size = settings.WorkbookDesignerSize;
			if (settings.WorkbookDesignerLocation.X >= 0 && settings.WorkbookDesignerLocation.Y >= 0)
			{
				StartPosition = FormStartPosition.Manual;
				Location = settings.WorkbookDesignerLocation;
			}
			if (settings.WorkbookDesignerWindowState != FormWindowState.Minimized)
				WindowState = settings.WorkbookDesignerWindowState;
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			var settings = SGP.Settings.Default;
			settings.WorkbookDesignerWindowState = WindowState;
			if (WindowState == FormWindowState.Normal)
			{
				settings.WorkbookDesignerLocation = Location;
				settings.WorkbookDesignerSize = Size;
			}
			try
			{
				settings.Save();
			}
			catch (System.Configuration.ConfigurationException)
			{
				// Settings that cannot be written are not kept; the designer still closes.
			}
			base.OnFormClosed(e);
		}

		private readonly WorkbookView _workbookView;
		private readonly FormulaBar _formulaBar;
		private readonly RecentFilesMenu _recentFiles;
	}
}
