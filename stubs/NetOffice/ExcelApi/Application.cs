// Stand-in for Excel's Application object as NetOffice wraps it (NetOffice.ExcelApi.Application).
// Excel is not run: the workbooks live in one SpreadsheetGear workbook set of the 024 core, which
// also calculates them; the window and user-interface switches are plain properties.
using System;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using NetOffice.ExcelApi.Enums;
using NetOffice.OfficeApi;
using SG = SpreadsheetGear;

namespace NetOffice.ExcelApi
{
	/// <summary>Excel's application interface; Evaluate lives here as in Excel's type library.</summary>
	public class _Application : COMObject
	{
		/// <summary>Evaluates a formula or name against the active sheet.</summary>
		public object Evaluate(object name)
		{
			var sheet = ((Application)this).ActiveSheet as Worksheet
				?? throw new COMException("There is no active sheet to evaluate against.");
			return sheet.Sheet.EvaluateValue(Convert.ToString(name, CultureInfo.InvariantCulture));
		}
	}

	/// <summary>
	/// The Excel application. The ProgId lets VB's CreateObject("Excel.Application") make one; a new
	/// instance starts with no workbook, like Excel started by automation.
	/// </summary>
	[ComVisible(true), ProgId("Excel.Application")]
	public class Application : _Application
	{
		internal readonly SG.IWorkbookSet Set;

		/// <summary>What Copy() without a destination put on the clipboard, for PasteSpecial.</summary>
		internal Range Clipboard;

		/// <summary>The Excel that is running: the first one made in this process (the host of the add-in).</summary>
		private static Application _running;

		/// <summary>A new Excel with no workbook open.</summary>
		public Application()
		{
			Set = SG.Factory.GetWorkbookSet();
			Workbooks = new Workbooks(this);
			if (_running == null) _running = this;
		}

		/// <summary>
		/// Attaches to the Excel that is running, sharing its workbooks; a new Excel when none runs.
		/// </summary>
		public Application(bool enableProxyService) : this()
		{
			if (_running == this) return;
			Set = _running.Set;
			Workbooks = _running.Workbooks;
		}

		public Workbooks Workbooks { get; }

		public Workbook ActiveWorkbook => Workbooks.Active;

		public object ActiveSheet => ActiveWorkbook?.ActiveSheet;

		public object Selection => (ActiveSheet as Worksheet)?.Selection;

		public Range ActiveCell => (ActiveSheet as Worksheet)?.Selection?.Cells[1, 1];

		public Window ActiveWindow => ActiveWorkbook?.Window;

		public Windows Windows => new Windows(Workbooks.Select(w => w.Window));

		/// <summary>The names of the active workbook.</summary>
		public Names Names => (ActiveWorkbook ?? throw new COMException("There is no active workbook.")).Names;

		public bool ScreenUpdating { get; set; } = true;

		public bool DisplayAlerts { get; set; } = true;

		public bool Interactive { get; set; } = true;

		public bool Visible { get; set; }

		/// <summary>Text shown in the status bar, or False for Excel's own.</summary>
		public object StatusBar { get; set; } = false;

		public string UserName { get; set; } = Environment.UserName;

		/// <summary>There is no Excel window here.</summary>
		public int Hwnd => 0;

		public OfficeApi.LanguageSettings LanguageSettings { get; } = new OfficeApi.LanguageSettings();

		public XlCalculation Calculation
		{
			get
			{
				switch (Set.Calculation)
				{
					case SG.Calculation.Manual: return XlCalculation.xlCalculationManual;
					case SG.Calculation.SemiAutomatic: return XlCalculation.xlCalculationSemiautomatic;
					default: return XlCalculation.xlCalculationAutomatic;
				}
			}
			set
			{
				Set.Calculation = value == XlCalculation.xlCalculationManual ? SG.Calculation.Manual
					: value == XlCalculation.xlCalculationSemiautomatic ? SG.Calculation.SemiAutomatic
					: SG.Calculation.Automatic;
			}
		}

		public bool CalculateBeforeSave { get; set; } = true;

		/// <summary>Whether Excel iterates circular references; the core has no such setting, so it is only kept.</summary>
		public bool Iteration { get; set; }

		public void Calculate() => Set.Calculate();

		/// <summary>Recalculates everything; the core rebuilds its dependencies on a full calculation.</summary>
		public void CalculateFullRebuild() => Set.CalculateFull();

		/// <summary>Activates the sheet of the range and selects the range.</summary>
		public void Goto(object reference = null, object scroll = null)
		{
			if (reference is Range r)
			{
				r.Worksheet.Activate();
				r.Select();
			}
		}

		/// <summary>The one international setting the parts ask for: the date order of this machine's culture (0 MDY, 1 DMY, 2 YMD).</summary>
		public object International(XlApplicationInternational index)
		{
			var pattern = CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern.ToLowerInvariant();
			int d = pattern.IndexOf('d'), m = pattern.IndexOf('m'), y = pattern.IndexOf('y');
			return y < d && y < m ? 2 : d < m ? 1 : 0;
		}

		/// <summary>Closes every workbook without saving.</summary>
		public void Quit()
		{
			foreach (var wb in Workbooks.ToList()) wb.Close(false);
		}
	}
}
