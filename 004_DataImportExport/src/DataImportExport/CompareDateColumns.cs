using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DataImportExport
{
	/// <summary>
	/// Shows the model's periods beside the imported columns, position by position, with the rows
	/// where they differ marked. OK imports the data as it is; "Resort" (or closing the form) asks
	/// for the imported columns to be matched to the model periods instead.
	/// </summary>
	public partial class CompareDateColumns : Form
	{
		public CompareDateColumns(List<string> modelPeriods, List<string> importedPeriods)
		{
			InitializeComponent();
			modelPeriods = modelPeriods ?? new List<string>();
			importedPeriods = importedPeriods ?? new List<string>();
			int count = Math.Max(modelPeriods.Count, importedPeriods.Count);
			for (int i = 0; i < count; i++)
			{
				string model = i < modelPeriods.Count ? modelPeriods[i] : "";
				string imported = i < importedPeriods.Count ? importedPeriods[i] : "";
				int row = dgvPeriods.Rows.Add(i + 1, model, imported);
				if (model != imported)
					dgvPeriods.Rows[row].DefaultCellStyle.BackColor = Color.MistyRose;
			}
		}

		private void cmdOK_Click(object sender, EventArgs e)
		{
			DialogResult = DialogResult.OK;
			Close();
		}

		private void cmdResort_Click(object sender, EventArgs e)
		{
			DialogResult = DialogResult.Cancel;
			Close();
		}
	}
}
