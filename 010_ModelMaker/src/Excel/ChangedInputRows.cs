using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using FenbeRo;
using SpreadsheetGear;
using UINext.Compatibility;

namespace ModelMaker
{
	/// <summary>
	/// The input rows the user has changed in the preview workbook, kept until they are taken
	/// into the model. Rows are laid out as the template says: the item's name in the label
	/// column, a constant in the constants column, a series from the first time column on.
	/// </summary>
	public class ChangedInputRows : IChangedInputRows, IEnumerable<IRange>
	{
		private readonly IWorkbook _book;
		private readonly ModelMakerOptions _options;
		private readonly bool _multivariable;
		private readonly List<IRange> _rows = new List<IRange>();
		private readonly HashSet<string> _cellsToIgnore = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

		public ChangedInputRows(IWorkbook book, ModelMakerOptions options, bool multivariable)
		{
			_book = book;
			_options = options;
			_multivariable = multivariable;
		}

		public bool EnableChangeTracking { get; set; } = true;

		private static string key(IRange range) => range.Worksheet.Name + "!" + range.Row;

		private static string cellKey(IRange cell) => cell.Worksheet.Name + "!" + cell.Address;

		/// <summary>Notes the row of the changed cell (once), unless the cell is to be ignored.</summary>
		public void AddChangedRowIfNotThere(IRange newRange)
		{
			if (!EnableChangeTracking || newRange == null) { return; }
			if (_cellsToIgnore.Contains(cellKey(newRange))) { return; }
			if (_rows.Any(r => key(r) == key(newRange))) { return; }
			_rows.Add(newRange.EntireRow);
		}

		public void AddChangedRowIfNotThere(RangeEither newRange)
		{
			AddChangedRowIfNotThere(newRange?.UnderlyingSSGearRange);
		}

		public void RemoveChangedRowIfThere(IRange rangeToRemove)
		{
			if (rangeToRemove == null) { return; }
			_rows.RemoveAll(r => key(r) == key(rangeToRemove));
		}

		/// <summary>A cell the program writes itself: changes to it are not the user's.</summary>
		public void AddCellToIgnore(IRange targetCell)
		{
			if (targetCell != null) { _cellsToIgnore.Add(cellKey(targetCell)); }
		}

		public IEnumerator<IRange> GetEnumerator() => _rows.GetEnumerator();

		IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

		/// <summary>
		/// Takes each changed row into the model: the input item named in its label column gets
		/// the constant (as its formula) or the series of values, and the row is done with. Rows
		/// that name no input item are left out.
		/// </summary>
		public void UpdateOpenBoxFromPreview(IProject project, ISchematicReportHandler handler)
		{
			if (project == null || !_rows.Any()) { return; }
			var template = _options?.TemplateBook;
			int labelCol = column(template?.LabelColumn);
			int constantsCol = column(template?.ConstantsColumn);
			int firstTimeCol = column(template?.FirstTimeColumn);
			if (labelCol < 0) { return; }
			var inputs = project.EquationNodes().Where(n => n.IsInput).ToList();
			UndoManager.Instance.PushComposite("Changes in the preview");
			try
			{
				foreach (var row in _rows.ToList())
				{
					var cells = row.Worksheet.Cells;
					int r = row.Row;
					string name = (cells[r, labelCol].Text ?? "").Trim();
					var node = inputs.FirstOrDefault(n => string.Equals(n.Name.Trim(), name, StringComparison.OrdinalIgnoreCase));
					if (node == null) { continue; }
					object constant = constantsCol >= 0 ? cells[r, constantsCol].Value : null;
					if (constant != null && !(constant is string s && s.Length == 0))
					{
						node.EquationOBXInternal = Convert.ToString(constant, CultureInfo.InvariantCulture);
					}
					else if (firstTimeCol >= 0)
					{
						var values = new List<object>();
						for (int c = firstTimeCol; c < firstTimeCol + 10000; c++)
						{
							var value = cells[r, c].Value;
							if (value == null) { break; }
							values.Add(value);
						}
						if (values.Any())
						{
							node.AddMultipleInputValues(new MMElements(), values.ToArray());
						}
					}
					_rows.Remove(row);
				}
				if (handler?.SelectedEquationNode != null)
				{
					handler.OnSelectedEquationNodeUpdated();
				}
			}
			finally
			{
				UndoManager.Instance.PopComposite();
			}
		}

		/// <summary>The 0-based index of a column letter ("A" is 0); -1 for none.</summary>
		private static int column(string letters)
		{
			if (string.IsNullOrEmpty(letters)) { return -1; }
			int result = 0;
			foreach (char ch in letters.ToUpperInvariant())
			{
				if (ch < 'A' || ch > 'Z') { return -1; }
				result = result * 26 + (ch - 'A' + 1);
			}
			return result - 1;
		}
	}
}
