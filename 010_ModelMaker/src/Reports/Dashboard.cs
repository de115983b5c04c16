using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using FenbeRo;
using Newtonsoft.Json;
using SpreadsheetGear;
using SpreadsheetGear.Charts;

namespace ModelMaker
{
	/// <summary>
	/// The dashboard: a report whose sections (the lines under each heading) are its tiles. Each
	/// section is shown as a chart and as a table of the items in it; the tiles are read again
	/// from the lines whenever a build resets tilesRead and hands over its function tree.
	/// </summary>
	public class Dashboard : Report, IDashboard
	{
		internal bool tilesRead;
		internal SourceModelVariables functionTree;
		private readonly List<IChartDefn> _charts = new List<IChartDefn>();
		private readonly List<ITableDefn> _tables = new List<ITableDefn>();
		private readonly Dictionary<string, ChartType> _chartTypes = new Dictionary<string, ChartType>();

		public Dashboard()
		{
		}

		public Dashboard(IProject parent) : base(parent)
		{
		}

		[JsonIgnore]
		public List<IChartDefn> Charts
		{
			get { readTiles(); return _charts; }
		}

		[JsonIgnore]
		public List<ITableDefn> Tables
		{
			get { readTiles(); return _tables; }
		}

		/// <summary>
		/// One tile per section: its heading (or the dashboard's title for lines above the first
		/// heading) and the built items of its lines.
		/// </summary>
		private void readTiles()
		{
			if (tilesRead) { return; }
			_charts.Clear();
			_tables.Clear();
			string title = Title;
			var items = new List<ISourceModelVariable>();
			foreach (var line in (ReportLines ?? new List<IReportLine>()).Where(l => l != null))
			{
				if (line is IReportHeader)
				{
					addTile(title, items);
					title = line.Name;
					items = new List<ISourceModelVariable>();
					continue;
				}
				var variable = functionTree?.ItemByName(line.UnNegatedName);
				if (variable != null) { items.Add(variable); }
			}
			addTile(title, items);
			tilesRead = functionTree != null;
		}

		private void addTile(string title, List<ISourceModelVariable> items)
		{
			if (!items.Any()) { return; }
			_chartTypes.TryGetValue(title ?? "", out var chartType);
			_charts.Add(new Tile { Title = title, SourceData = items, ChartType = chartType });
			_tables.Add(new Tile { Title = title, SourceData = items });
		}

		/// <summary>
		/// Lets the user choose the kind of each chart on the dashboard sheet (the charts of the
		/// tiles whose titles name a drawing on the sheet, or all of them when the sheet has none).
		/// </summary>
		public DialogResult ShowChartFormatter(IWorksheet dashboardSheet)
		{
			var shapeNames = new HashSet<string>();
			if (dashboardSheet?.Shapes != null)
			{
				foreach (SpreadsheetGear.Shapes.IShape shape in dashboardSheet.Shapes) { shapeNames.Add(shape.Name); }
			}
			var charts = Charts.Where(c => !shapeNames.Any() || shapeNames.Contains(c.Title)).ToList();
			using (var form = new Form { Text = "Dashboard charts", FormBorderStyle = FormBorderStyle.FixedDialog, StartPosition = FormStartPosition.CenterParent, AutoSize = true, AutoSizeMode = AutoSizeMode.GrowAndShrink })
			{
				var table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Dock = DockStyle.Fill, Padding = new Padding(8) };
				var choices = new List<(IChartDefn chart, ComboBox box)>();
				foreach (var chart in charts)
				{
					table.Controls.Add(new Label { Text = chart.Title, AutoSize = true, Anchor = AnchorStyles.Left });
					var box = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 160 };
					box.Items.AddRange(System.Enum.GetNames(typeof(ChartType)));
					box.SelectedItem = chart.ChartType.ToString();
					table.Controls.Add(box);
					choices.Add((chart, box));
				}
				var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
				var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
				table.Controls.Add(ok);
				table.Controls.Add(cancel);
				form.Controls.Add(table);
				form.AcceptButton = ok;
				form.CancelButton = cancel;
				var result = form.ShowDialog();
				if (result == DialogResult.OK)
				{
					foreach (var (chart, box) in choices)
					{
						chart.ChartType = (ChartType)System.Enum.Parse(typeof(ChartType), (string)box.SelectedItem);
						_chartTypes[chart.Title ?? ""] = chart.ChartType;
					}
				}
				return result;
			}
		}

		private sealed class Tile : IChartDefn, ITableDefn
		{
			public List<ISourceModelVariable> SourceData { get; set; }
			public string Title { get; set; }
			public ChartType ChartType { get; set; }
		}
	}
}
