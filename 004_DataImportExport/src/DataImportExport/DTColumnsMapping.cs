using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace DataImportExport
{
	/// <summary>
	/// Lets the user give each imported field (a column of a sheet, or a sheet of a workbook) one of
	/// a fixed list of choices, such as "Formula", "Varies By" or "Ignore". Every field starts on the
	/// first choice.
	/// </summary>
	public partial class DTColumnsMapping : Form
	{
		private readonly List<string> _fields;

		/// <summary>
		/// The choice made for each field, keyed by the field's 1-based position ("1", "2", ...), the
		/// same names DataTableImport gives the columns of the imported table; null until the user
		/// presses OK.
		/// </summary>
		public Dictionary<string, string> ColumnsMap { get; private set; }

		/// <param name="fields">The fields to map, in order.</param>
		/// <param name="headers">The titles of the field column and of the choice column.</param>
		/// <param name="choices">The choices offered for every field.</param>
		public DTColumnsMapping(IEnumerable<string> fields, string[] headers, object[] choices)
		{
			if (fields == null)
				throw new ArgumentNullException(nameof(fields));
			if (choices == null || choices.Length == 0)
				throw new ArgumentException("At least one choice is needed", nameof(choices));
			InitializeComponent();
			_fields = fields.ToList();
			if (headers != null && headers.Length > 0)
				colField.HeaderText = headers[0];
			if (headers != null && headers.Length > 1)
				colChoice.HeaderText = headers[1];
			colChoice.Items.AddRange(choices);
			foreach (string field in _fields)
			{
				dgvMapping.Rows.Add(field, choices[0]);
			}
		}

		private void cmdOK_Click(object sender, EventArgs e)
		{
			dgvMapping.EndEdit();
			var map = new Dictionary<string, string>();
			for (int i = 0; i < _fields.Count; i++)
			{
				map.Add((i + 1).ToString(), Convert.ToString(dgvMapping.Rows[i].Cells[colChoice.Index].Value));
			}
			ColumnsMap = map;
			DialogResult = DialogResult.OK;
			Close();
		}

		private void cmdCancel_Click(object sender, EventArgs e)
		{
			ColumnsMap = null;
			DialogResult = DialogResult.Cancel;
			Close();
		}
	}
}
