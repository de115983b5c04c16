using System.Collections.Generic;
using SpreadsheetGear;
using System.Linq;
using FenbeRo;

namespace ModelMaker.Scenarios {
	/// <summary>
	/// A collection (key value pairs) containing <see cref="IModelResultOneElementCombination"/>s for a single variable In a single model. The key is a mult-dimensional tuple
	/// of strings, where the elements of the dimensions are stored in the key value pair.
	/// For example, If a variable X has two dimensions, color {red, blue} and year {2016,2017} the key values would be ("red",2016),("red",2017),("blue",2016),("blue",2017).
	/// </summary>
	/// <remarks>
	/// All keys should have a <see cref="IModelResultOneElementCombination"/>; i.e. these dictionaries should be full
	/// </remarks>
	public class ModelResultsOneVariable : Dictionary<MMElements, IModelResultOneElementCombination>, IModelResultsOneVariable {
		public ModelResultsOneVariable(bool IsConstant) => this.IsConstant = IsConstant;

		public bool IsConstant { get; }

		/// <summary>
		/// Each element combination adds its key as one more left-hand column, and the returned
		/// cell is the position where the next entry should start.
		/// </summary>
		public IRange ExportToPowerBITable(IRange startCell, List<string> leftHandColumns) {
			foreach (var kvp in this) {                
				startCell = kvp.Value.ExportToPowerBITable(startCell, leftHandColumns.Append(kvp.Key.ToString()).ToList());
			}
			return startCell;
		}
	}
}
