using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using FenbeRo;

namespace ModelMaker
{
	/// <summary>
	/// Asks how values over a dimension are combined: SUM, MEAN, MAX or MIN (the prefix of the
	/// formula language's ...OVER functions). ChosenFunction is empty when cancelled.
	/// </summary>
	public class ConsolidationFunction : Form
	{
		internal static readonly string[] Functions = { "SUM", "MEAN", "MAX", "MIN" };

		protected readonly ComboBox FunctionBox = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 180 };
		protected readonly FlowLayoutPanel Panel = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, Padding = new Padding(10) };

		public ConsolidationFunction()
		{
			Text = "How should the values be combined?";
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterParent;
			MaximizeBox = false;
			MinimizeBox = false;
			AutoSize = true;
			AutoSizeMode = AutoSizeMode.GrowAndShrink;
			FunctionBox.Items.AddRange(Functions.Cast<object>().ToArray());
			FunctionBox.SelectedIndex = 0;
			Controls.Add(Panel);
		}

		protected override void OnLoad(EventArgs e)
		{
			Panel.Controls.Add(new Label { Text = "Combine with:", AutoSize = true });
			Panel.Controls.Add(FunctionBox);
			var buttons = new FlowLayoutPanel { AutoSize = true };
			var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
			var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
			buttons.Controls.Add(ok);
			buttons.Controls.Add(cancel);
			Panel.Controls.Add(buttons);
			AcceptButton = ok;
			CancelButton = cancel;
			base.OnLoad(e);
		}

		public string ChosenFunction => DialogResult == DialogResult.OK ? (string)FunctionBox.SelectedItem : "";
	}

	/// <summary>
	/// Asks for the dimension and the way to combine values for adding totals of the items
	/// named. SelectedDimension and SelectedFunction are null when cancelled.
	/// </summary>
	public class AddTotal : ConsolidationFunction
	{
		private readonly ComboBox _dimensionBox = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 180 };
		private readonly MMDimensions _dimensions;
		private readonly string _itemNames;

		public AddTotal(MMDimensions dimensions, string itemNames)
		{
			_dimensions = dimensions ?? new MMDimensions();
			_itemNames = itemNames ?? "";
			Text = "Add totals";
			foreach (var dimension in _dimensions) { _dimensionBox.Items.Add(dimension.Name); }
			if (_dimensionBox.Items.Count > 0) { _dimensionBox.SelectedIndex = 0; }
		}

		protected override void OnLoad(EventArgs e)
		{
			Panel.Controls.Add(new Label { Text = "Add totals of: " + _itemNames, AutoSize = true, MaximumSize = new Size(400, 0) });
			Panel.Controls.Add(new Label { Text = "Over the dimension:", AutoSize = true });
			Panel.Controls.Add(_dimensionBox);
			base.OnLoad(e);
		}

		public MMDimension SelectedDimension =>
			DialogResult == DialogResult.OK && _dimensionBox.SelectedIndex >= 0 ? _dimensions.ElementAt(_dimensionBox.SelectedIndex) : null;

		public string SelectedFunction => DialogResult == DialogResult.OK ? ChosenFunction : null;
	}
}
