using FenbeRo;
using SpreadsheetGear;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModelMaker.Scenarios {
	/// <summary>
	/// A collection (key value pairs) of IResultsOfOneModel. The key is the name of the model, and the value is an
	/// IModelResultsOneScenario for that model.
	/// </summary>
	[Serializable]
	public partial class ResultsOfModels:Dictionary<string, IResultsOfOneModel>, IResultsOfModels {
		/// <summary>
		/// The dictionary keys are returned as the scenario names.
		/// </summary>
		public List<string> ScenarioNames => Keys.ToList();

		public IWorkbook ExportToPowerBITable() {
			IWorkbookSet temporaryWorkSet = Factory.GetWorkbookSet();
			
			// Recalculation is switched off while the results are written, and the workbook set is
			// locked only for the duration of the export.
			temporaryWorkSet.NeverRecalc = true;
			temporaryWorkSet.GetLock();
			try {
				IWorkbook wrkbk = temporaryWorkSet.Workbooks.Add();
				IWorksheet sheet = wrkbk.Worksheets[0];
				var addressOffset = populateSheetHeaders(sheet);

				foreach (KeyValuePair<string, IResultsOfOneModel> kvp in this) {
					// Each model continues writing where the previous one stopped, so rows from
					// successive scenarios are stacked rather than overwritten.
					addressOffset = kvp.Value.ExportToPowerBITable(addressOffset, kvp.Key);
				}

				return wrkbk;
			}
			finally {
				temporaryWorkSet.ReleaseLock();
			}
		}
	}
}
