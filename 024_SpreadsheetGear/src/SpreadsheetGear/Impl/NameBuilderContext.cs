// The workbook set that FactoryImpl creates (it names it NameBuilderContext): its workbooks, the
// lock, the culture, the calculation mode and the custom functions added to it.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using SpreadsheetGear.Commands;

// The WPF view takes the set's own command manager.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SpreadsheetGear2023.Windows.WPF")]

namespace SpreadsheetGear
{
	internal sealed class NameBuilderContext : IWorkbookSet
	{
		private readonly object lockObject = new object();
		private readonly WorkbooksImpl workbooks;
		private Calculation calculation = Calculation.Automatic;
		private bool disposed;

		internal NameBuilderContext() : this(CultureInfo.CurrentCulture)
		{
		}

		internal NameBuilderContext(CultureInfo cultureInfo)
		{
			Culture = cultureInfo ?? CultureInfo.CurrentCulture;
			workbooks = new WorkbooksImpl(this);
		}

		internal IWorkbooks GetWorkbooks()
		{
			return workbooks;
		}

		/// <summary>The custom functions by upper-case name, looked up when a formula calls one.</summary>
		internal readonly Dictionary<String, CustomFunctions.Function> Functions = new Dictionary<String, CustomFunctions.Function>(StringComparer.OrdinalIgnoreCase);

		internal CommandManager CommandManager { get; set; }

		public IWorkbooks Workbooks { get { return workbooks; } }

		public IFactory Factory { get { return FactoryImpl.Instance; } }

		public bool IsDisposed { get { return disposed; } }

		public CultureInfo Culture { get; }

		public ReferenceStyle ReferenceStyle { get; set; }

		public void GetLock()
		{
			Monitor.Enter(lockObject);
		}

		public void ReleaseLock()
		{
			Monitor.Exit(lockObject);
		}

		public void Add(CustomFunctions.Function function)
		{
			Functions[function.Name] = function;
			foreach (WorkbookImpl workbook in workbooks)
				workbook.Changed();
		}

		public Calculation Calculation
		{
			get { return calculation; }
			set
			{
				calculation = value;
				if (value == Calculation.Automatic)
					Calculate();
			}
		}

		public void Calculate()
		{
			if (NeverRecalc)
				return;
			foreach (WorkbookImpl workbook in workbooks)
				workbook.Recalculate();
			RaiseEndCalculate();
		}

		public void CalculateFull()
		{
			Calculate();
		}

		public bool CalculateBeforeSave { get; set; } = true;

		/// <summary>Kept for the callers; calculation here always runs on the caller's thread.</summary>
		public bool BackgroundCalculation { get; set; }

		/// <summary>While true, nothing is recalculated, not even by Calculate.</summary>
		public bool NeverRecalc { get; set; }

		public event EventHandler<EndCalculateEventArgs> EndCalculate;

		/// <summary>Rebuilding the dependencies is what a full calculation does here.</summary>
		public void CalculateFullRebuild()
		{
			CalculateFull();
		}

		internal void RaiseEndCalculate()
		{
			var handler = EndCalculate;
			if (handler != null)
				handler(this, new EndCalculateEventArgs(this));
		}

		public IWorkbook ActiveWorkbook { get { return workbooks.Active; } }

		public IWorksheet ActiveWorksheet
		{
			get { return workbooks.Active == null ? null : workbooks.Active.ActiveWorksheet; }
		}

		public void Dispose()
		{
			foreach (WorkbookImpl workbook in new List<WorkbookImpl>(workbooks.List))
				workbook.Close();
			disposed = true;
		}
	}
}
