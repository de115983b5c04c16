/*
 * A WinForms panel shows and edits the page setup of one printable target: print area and title
 * text, gridline, black-and-white and heading flags, comment placement and page order.
 * SetPrintable stores the target and refreshes the panel. LoadControls copies the IPageSetup
 * values into the controls. ApplyControlValue and ValidateText write edits back to the IPageSetup.
 * Every read and write goes through the PageSetup property, which fetches the setup from the
 * current printable on each access. The panel stays disabled while no printable is set.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;

internal class PanelPageSetupSheet : ExplorerPanel
{
	private IPrintable printable;

	private ITextBinding printAreaBinding;

	private ITextBinding printTitleRowsBinding;

	private ITextBinding printTitleColumnsBinding;

	private IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private LabelSeparatorControl lineLabelPrintOptions;

	private TableLayoutPanel tableLayoutPanelPrintOptions;

	private ExplorerCheckBox checkBoxGridlines;

	private ExplorerCheckBox checkBoxBlackWhite;

	private ExplorerCheckBox checkBoxHeaders;

	private TableLayoutPanel tableLayoutPanelPrint;

	private Button buttonPrint;

	private Button buttonPrintPreview;

	private LabelSeparatorControl lineLabelPageOrder;

	private TableLayoutPanel tableLayoutPanelPageOrder;

	private ExplorerRadioButton radioButtonDownThenOver;

	private ExplorerRadioButton radioButtonOverThenDown;

	private LabelSeparatorControl lineLabelPrintArea;

	private TableLayoutPanel tableLayoutPanelPrintArea;

	private TextBox textBoxPrintArea;

	private TextBox textBoxPrintTitleRows;

	private TextBox textBoxPrintTitleColumns;

	private Label labelPrintArea;

	private Label labelPrintTitleRows;

	private Label labelPrintTitleColumns;

	private Label labelComments;

	private ComboBox comboBoxComments;

	private TableLayoutPanel tableLayoutPanelComments;

	/// <summary>
	/// Fetched again on every access, so a printable swapped in by SetPrintable takes effect at
	/// once with no cached setup to clear.
	/// </summary>
	private IPageSetup PageSetup
	{
		get
		{
			return PrintableHelper.GetPageSetup(this.printable);
		}
	}

	private bool HasPrintable
	{
		get
		{
			return this.printable != null;
		}
	}

	public PanelPageSetupSheet()
		: this(null)
	{
	}

	/// <summary>
	/// The three text bindings are created only after InitializeComponent has built the text boxes
	/// they wrap.
	/// </summary>
	internal PanelPageSetupSheet(PanelContext A_0)
		: base(A_0)
	{
		this.InitializeComponent();
		base.InitializePanel();
		this.printAreaBinding = base.AddTextBinding(this.textBoxPrintArea, true);
		this.printTitleRowsBinding = base.AddTextBinding(this.textBoxPrintTitleRows, true);
		this.printTitleColumnsBinding = base.AddTextBinding(this.textBoxPrintTitleColumns, true);
	}

	internal override void UpdateEnabledState()
	{
		base.UpdateEnabledState();
		// The panel is enabled only when the base allows it and a printable is set. A panel with
		// no target cannot reach PageSetup from the user interface.
		base.Enabled = (base.Enabled & this.HasPrintable);
	}

	internal void SetPrintable(IPrintable A_0)
	{
		this.printable = A_0;
		base.RefreshPanel();
	}

	/// <summary>
	/// Setting Checked or SelectedIndex here raises the handlers wired in InitializeComponent,
	/// which pass the control to OnControlValueChanged.
	/// </summary>
	internal override void LoadControls()
	{
		this.textBoxPrintArea.Text = this.PageSetup.PrintArea;
		this.textBoxPrintTitleRows.Text = this.PageSetup.PrintTitleRows;
		this.textBoxPrintTitleColumns.Text = this.PageSetup.PrintTitleColumns;
		this.checkBoxGridlines.Checked = this.PageSetup.PrintGridlines;
		this.checkBoxBlackWhite.Checked = this.PageSetup.BlackAndWhite;
		this.checkBoxHeaders.Checked = this.PageSetup.PrintHeadings;
		// Combo indices 0, 1 and 2 follow the item order None, At end, As displayed. Any other
		// PrintLocation leaves the current selection unchanged.
		switch (this.PageSetup.PrintComments)
		{
		case PrintLocation.None:
			this.comboBoxComments.SelectedIndex = 0;
			break;
		case PrintLocation.AtEnd:
			this.comboBoxComments.SelectedIndex = 1;
			break;
		case PrintLocation.AsDisplayed:
			this.comboBoxComments.SelectedIndex = 2;
			break;
		}
		switch (this.PageSetup.Order)
		{
		case Order.DownThenOver:
			this.radioButtonDownThenOver.Checked = true;
			break;
		case Order.OverThenDown:
			this.radioButtonOverThenDown.Checked = true;
			break;
		}
		((TextBinding)this.printAreaBinding).Reset();
		((TextBinding)this.printTitleRowsBinding).Reset();
		((TextBinding)this.printTitleColumnsBinding).Reset();
	}

	/// <summary>
	/// The sender is matched by reference against each control field. A control that matches none
	/// writes nothing.
	/// </summary>
	internal override void ApplyControlValue(object A_0)
	{
		if (A_0 == this.textBoxPrintArea)
		{
			this.PageSetup.PrintArea = this.textBoxPrintArea.Text;
		}
		else if (A_0 == this.textBoxPrintTitleRows)
		{
			this.PageSetup.PrintTitleRows = this.textBoxPrintTitleRows.Text;
		}
		else if (A_0 == this.textBoxPrintTitleColumns)
		{
			this.PageSetup.PrintTitleColumns = this.textBoxPrintTitleColumns.Text;
		}
		else if (A_0 == this.checkBoxGridlines)
		{
			this.PageSetup.PrintGridlines = this.checkBoxGridlines.Checked;
		}
		else if (A_0 == this.checkBoxBlackWhite)
		{
			this.PageSetup.BlackAndWhite = this.checkBoxBlackWhite.Checked;
		}
		else if (A_0 == this.checkBoxHeaders)
		{
			this.PageSetup.PrintHeadings = this.checkBoxHeaders.Checked;
		}
		else if (A_0 == this.comboBoxComments)
		{
			switch (this.comboBoxComments.SelectedIndex)
			{
			case 0:
				this.PageSetup.PrintComments = PrintLocation.None;
				break;
			case 1:
				this.PageSetup.PrintComments = PrintLocation.AtEnd;
				break;
			case 2:
				this.PageSetup.PrintComments = PrintLocation.AsDisplayed;
				break;
			}
		}
		else if (A_0 == this.radioButtonDownThenOver || A_0 == this.radioButtonOverThenDown)
		{
			if (this.radioButtonDownThenOver.Checked)
			{
				this.PageSetup.Order = Order.DownThenOver;
			}
			else if (this.radioButtonOverThenDown.Checked)
			{
				this.PageSetup.Order = Order.OverThenDown;
			}
		}
	}

	/// <summary>
	/// A text box is written only when its text differs from the stored value. Any exception makes
	/// the method return false, including one thrown by a setter rejecting the text. An argument
	/// that is not a TextBox casts to null, its Text access throws, and the result is false.
	/// </summary>
	internal override bool ValidateText(object A_0)
	{
		bool result = true;
		try
		{
			TextBox textBox = A_0 as TextBox;
			string text = textBox.Text;
			if (textBox == this.textBoxPrintArea)
			{
				if (!string.Equals(this.PageSetup.PrintArea, text))
				{
					this.PageSetup.PrintArea = text;
				}
			}
			else if (textBox == this.textBoxPrintTitleRows)
			{
				if (!string.Equals(this.PageSetup.PrintTitleRows, text))
				{
					this.PageSetup.PrintTitleRows = text;
				}
			}
			else if (textBox == this.textBoxPrintTitleColumns && !string.Equals(this.PageSetup.PrintTitleColumns, text))
			{
				this.PageSetup.PrintTitleColumns = text;
			}
		}
		catch (Exception)
		{
			result = false;
		}
		return result;
	}

	internal override string PanelDescription
	{
		get
		{
			return "Select or enter page setup options";
		}
	}

	/// <summary>
	/// Print and preview call the same base method with the current printable and differ only in
	/// the two flags passed.
	/// </summary>
	private void buttonPrint_Click(object A_0, EventArgs A_1)
	{
		base.Print(this.printable, false, true);
	}

	private void buttonPrintPreview_Click(object A_0, EventArgs A_1)
	{
		base.Print(this.printable, true, false);
	}

	private void control_CheckedChanged(object A_0, EventArgs A_1)
	{
		base.OnControlValueChanged(A_0);
	}

	private void comboBoxComments_SelectedIndexChanged(object A_0, EventArgs A_1)
	{
		base.OnControlValueChanged(A_0);
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && this.components != null)
		{
			this.components.Dispose();
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// The comment items must stay in the order None, At end, As displayed, because the index
	/// switches in LoadControls and ApplyControlValue depend on it. The print buttons sit in column
	/// 2, which spans all 10 rows.
	/// </summary>
	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.lineLabelPrintOptions = new LabelSeparatorControl();
		this.tableLayoutPanelPrintOptions = new TableLayoutPanel();
		this.checkBoxGridlines = new ExplorerCheckBox();
		this.checkBoxBlackWhite = new ExplorerCheckBox();
		this.checkBoxHeaders = new ExplorerCheckBox();
		this.tableLayoutPanelPrint = new TableLayoutPanel();
		this.buttonPrint = new Button();
		this.buttonPrintPreview = new Button();
		this.lineLabelPageOrder = new LabelSeparatorControl();
		this.tableLayoutPanelPageOrder = new TableLayoutPanel();
		this.radioButtonDownThenOver = new ExplorerRadioButton();
		this.radioButtonOverThenDown = new ExplorerRadioButton();
		this.lineLabelPrintArea = new LabelSeparatorControl();
		this.tableLayoutPanelPrintArea = new TableLayoutPanel();
		this.textBoxPrintArea = new TextBox();
		this.textBoxPrintTitleRows = new TextBox();
		this.textBoxPrintTitleColumns = new TextBox();
		this.labelPrintArea = new Label();
		this.labelPrintTitleRows = new Label();
		this.labelPrintTitleColumns = new Label();
		this.tableLayoutPanelComments = new TableLayoutPanel();
		this.labelComments = new Label();
		this.comboBoxComments = new ComboBox();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelPrintOptions.SuspendLayout();
		this.tableLayoutPanelPrint.SuspendLayout();
		this.tableLayoutPanelPageOrder.SuspendLayout();
		this.tableLayoutPanelPrintArea.SuspendLayout();
		this.tableLayoutPanelComments.SuspendLayout();
		base.SuspendLayout();
		// tableLayoutPanelMain
		this.tableLayoutPanelMain.ColumnCount = 3;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 5f));
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelPrintOptions, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPrintOptions, 0, 4);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPrint, 2, 0);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelPageOrder, 0, 8);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPageOrder, 0, 9);
		this.tableLayoutPanelMain.Controls.Add(this.lineLabelPrintArea, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPrintArea, 0, 1);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelComments, 0, 6);
		this.tableLayoutPanelMain.Dock = DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new Point(0, 0);
		this.tableLayoutPanelMain.Margin = new Padding(0);
		this.tableLayoutPanelMain.MinimumSize = new Size(320, 220);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new Padding(8, 5, 8, 8);
		this.tableLayoutPanelMain.RowCount = 10;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 6f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.Size = new Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		// lineLabelPrintOptions
		this.lineLabelPrintOptions.Dock = DockStyle.Top;
		this.lineLabelPrintOptions.Location = new Point(11, 123);
		this.lineLabelPrintOptions.Name = "lineLabelPrintOptions";
		this.lineLabelPrintOptions.Size = new Size(361, 15);
		this.lineLabelPrintOptions.TabIndex = 2;
		this.lineLabelPrintOptions.TabStop = false;
		this.lineLabelPrintOptions.Text = "Print options";
		// tableLayoutPanelPrintOptions
		this.tableLayoutPanelPrintOptions.AutoSize = true;
		this.tableLayoutPanelPrintOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelPrintOptions.ColumnCount = 2;
		this.tableLayoutPanelPrintOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelPrintOptions.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelPrintOptions.Controls.Add(this.checkBoxGridlines, 0, 0);
		this.tableLayoutPanelPrintOptions.Controls.Add(this.checkBoxBlackWhite, 0, 1);
		this.tableLayoutPanelPrintOptions.Controls.Add(this.checkBoxHeaders, 1, 1);
		this.tableLayoutPanelPrintOptions.Location = new Point(11, 144);
		this.tableLayoutPanelPrintOptions.Name = "tableLayoutPanelPrintOptions";
		this.tableLayoutPanelPrintOptions.RowCount = 2;
		this.tableLayoutPanelPrintOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPrintOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPrintOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelPrintOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelPrintOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelPrintOptions.Size = new Size(261, 46);
		this.tableLayoutPanelPrintOptions.TabIndex = 3;
		// checkBoxGridlines
		this.checkBoxGridlines.AutoSize = true;
		this.checkBoxGridlines.Location = new Point(3, 3);
		this.checkBoxGridlines.Name = "checkBoxGridlines";
		this.checkBoxGridlines.Size = new Size(66, 17);
		this.checkBoxGridlines.TabIndex = 0;
		this.checkBoxGridlines.Text = "&Gridlines";
		this.checkBoxGridlines.UseVisualStyleBackColor = true;
		this.checkBoxGridlines.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		// checkBoxBlackWhite
		this.checkBoxBlackWhite.AutoSize = true;
		this.checkBoxBlackWhite.Location = new Point(3, 26);
		this.checkBoxBlackWhite.Name = "checkBoxBlackWhite";
		this.checkBoxBlackWhite.Size = new Size(102, 17);
		this.checkBoxBlackWhite.TabIndex = 1;
		this.checkBoxBlackWhite.Text = "&Black and white";
		this.checkBoxBlackWhite.UseVisualStyleBackColor = true;
		this.checkBoxBlackWhite.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		// checkBoxHeaders
		this.checkBoxHeaders.AutoSize = true;
		this.checkBoxHeaders.Location = new Point(111, 26);
		this.checkBoxHeaders.Name = "checkBoxHeaders";
		this.checkBoxHeaders.Size = new Size(147, 17);
		this.checkBoxHeaders.TabIndex = 2;
		this.checkBoxHeaders.Text = "Row and column &headers";
		this.checkBoxHeaders.UseVisualStyleBackColor = true;
		this.checkBoxHeaders.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		// tableLayoutPanelPrint
		this.tableLayoutPanelPrint.Anchor = AnchorStyles.Top | AnchorStyles.Right;
		this.tableLayoutPanelPrint.AutoSize = true;
		this.tableLayoutPanelPrint.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelPrint.ColumnCount = 1;
		this.tableLayoutPanelPrint.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelPrint.Controls.Add(this.buttonPrint, 0, 0);
		this.tableLayoutPanelPrint.Controls.Add(this.buttonPrintPreview, 0, 2);
		this.tableLayoutPanelPrint.Location = new Point(383, 8);
		this.tableLayoutPanelPrint.Name = "tableLayoutPanelPrint";
		this.tableLayoutPanelPrint.RowCount = 3;
		this.tableLayoutPanelMain.SetRowSpan(this.tableLayoutPanelPrint, 10);
		this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle(SizeType.Absolute, 5f));
		this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPrint.Size = new Size(86, 63);
		this.tableLayoutPanelPrint.TabIndex = 7;
		// buttonPrint
		this.buttonPrint.AutoSize = true;
		this.buttonPrint.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.buttonPrint.Location = new Point(3, 3);
		this.buttonPrint.MinimumSize = new Size(80, 0);
		this.buttonPrint.Name = "buttonPrint";
		this.buttonPrint.Size = new Size(80, 23);
		this.buttonPrint.TabIndex = 0;
		this.buttonPrint.Text = "&Print...";
		this.buttonPrint.UseVisualStyleBackColor = true;
		this.buttonPrint.Click += new EventHandler(this.buttonPrint_Click);
		// buttonPrintPreview
		this.buttonPrintPreview.AutoSize = true;
		this.buttonPrintPreview.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.buttonPrintPreview.Location = new Point(3, 37);
		this.buttonPrintPreview.MinimumSize = new Size(80, 0);
		this.buttonPrintPreview.Name = "buttonPrintPreview";
		this.buttonPrintPreview.Size = new Size(80, 23);
		this.buttonPrintPreview.TabIndex = 1;
		this.buttonPrintPreview.Text = "Print Previe&w";
		this.buttonPrintPreview.UseVisualStyleBackColor = true;
		this.buttonPrintPreview.Click += new EventHandler(this.buttonPrintPreview_Click);
		// lineLabelPageOrder
		this.lineLabelPageOrder.Dock = DockStyle.Top;
		this.lineLabelPageOrder.Location = new Point(11, 245);
		this.lineLabelPageOrder.Name = "lineLabelPageOrder";
		this.lineLabelPageOrder.Size = new Size(361, 15);
		this.lineLabelPageOrder.TabIndex = 5;
		this.lineLabelPageOrder.TabStop = false;
		this.lineLabelPageOrder.Text = "Page order";
		// tableLayoutPanelPageOrder
		this.tableLayoutPanelPageOrder.AutoSize = true;
		this.tableLayoutPanelPageOrder.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelPageOrder.ColumnCount = 2;
		this.tableLayoutPanelPageOrder.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelPageOrder.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelPageOrder.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelPageOrder.Controls.Add(this.radioButtonDownThenOver, 0, 0);
		this.tableLayoutPanelPageOrder.Controls.Add(this.radioButtonOverThenDown, 1, 0);
		this.tableLayoutPanelPageOrder.Location = new Point(11, 266);
		this.tableLayoutPanelPageOrder.Name = "tableLayoutPanelPageOrder";
		this.tableLayoutPanelPageOrder.RowCount = 1;
		this.tableLayoutPanelPageOrder.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPageOrder.Size = new Size(214, 23);
		this.tableLayoutPanelPageOrder.TabIndex = 6;
		// radioButtonDownThenOver
		this.radioButtonDownThenOver.AutoSize = true;
		this.radioButtonDownThenOver.Location = new Point(3, 3);
		this.radioButtonDownThenOver.Name = "radioButtonDownThenOver";
		this.radioButtonDownThenOver.Size = new Size(101, 17);
		this.radioButtonDownThenOver.TabIndex = 0;
		this.radioButtonDownThenOver.TabStop = true;
		this.radioButtonDownThenOver.Text = "&Down then over";
		this.radioButtonDownThenOver.UseVisualStyleBackColor = true;
		this.radioButtonDownThenOver.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		// radioButtonOverThenDown
		this.radioButtonOverThenDown.AutoSize = true;
		this.radioButtonOverThenDown.Location = new Point(110, 3);
		this.radioButtonOverThenDown.Name = "radioButtonOverThenDown";
		this.radioButtonOverThenDown.Size = new Size(101, 17);
		this.radioButtonOverThenDown.TabIndex = 1;
		this.radioButtonOverThenDown.TabStop = true;
		this.radioButtonOverThenDown.Text = "O&ver then down";
		this.radioButtonOverThenDown.UseVisualStyleBackColor = true;
		this.radioButtonOverThenDown.CheckedChanged += new EventHandler(this.control_CheckedChanged);
		// lineLabelPrintArea
		this.lineLabelPrintArea.Dock = DockStyle.Top;
		this.lineLabelPrintArea.Location = new Point(11, 8);
		this.lineLabelPrintArea.Name = "lineLabelPrintArea";
		this.lineLabelPrintArea.Size = new Size(361, 15);
		this.lineLabelPrintArea.TabIndex = 0;
		this.lineLabelPrintArea.TabStop = false;
		this.lineLabelPrintArea.Text = "Print area and titles";
		// tableLayoutPanelPrintArea
		this.tableLayoutPanelPrintArea.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		this.tableLayoutPanelPrintArea.AutoSize = true;
		this.tableLayoutPanelPrintArea.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelPrintArea.ColumnCount = 3;
		this.tableLayoutPanelPrintArea.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelPrintArea.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelPrintArea.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 15f));
		this.tableLayoutPanelPrintArea.Controls.Add(this.textBoxPrintArea, 1, 0);
		this.tableLayoutPanelPrintArea.Controls.Add(this.textBoxPrintTitleRows, 1, 1);
		this.tableLayoutPanelPrintArea.Controls.Add(this.textBoxPrintTitleColumns, 1, 2);
		this.tableLayoutPanelPrintArea.Controls.Add(this.labelPrintArea, 0, 0);
		this.tableLayoutPanelPrintArea.Controls.Add(this.labelPrintTitleRows, 0, 1);
		this.tableLayoutPanelPrintArea.Controls.Add(this.labelPrintTitleColumns, 0, 2);
		this.tableLayoutPanelPrintArea.Location = new Point(11, 29);
		this.tableLayoutPanelPrintArea.Name = "tableLayoutPanelPrintArea";
		this.tableLayoutPanelPrintArea.RowCount = 3;
		this.tableLayoutPanelPrintArea.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPrintArea.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPrintArea.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelPrintArea.Size = new Size(361, 78);
		this.tableLayoutPanelPrintArea.TabIndex = 1;
		// textBoxPrintArea
		this.textBoxPrintArea.Dock = DockStyle.Fill;
		this.textBoxPrintArea.Location = new Point(101, 3);
		this.textBoxPrintArea.Name = "textBoxPrintArea";
		this.textBoxPrintArea.Size = new Size(242, 20);
		this.textBoxPrintArea.TabIndex = 1;
		// textBoxPrintTitleRows
		this.textBoxPrintTitleRows.Dock = DockStyle.Fill;
		this.textBoxPrintTitleRows.Location = new Point(101, 29);
		this.textBoxPrintTitleRows.Name = "textBoxPrintTitleRows";
		this.textBoxPrintTitleRows.Size = new Size(242, 20);
		this.textBoxPrintTitleRows.TabIndex = 3;
		// textBoxPrintTitleColumns
		this.textBoxPrintTitleColumns.Dock = DockStyle.Fill;
		this.textBoxPrintTitleColumns.Location = new Point(101, 55);
		this.textBoxPrintTitleColumns.Name = "textBoxPrintTitleColumns";
		this.textBoxPrintTitleColumns.Size = new Size(242, 20);
		this.textBoxPrintTitleColumns.TabIndex = 5;
		// labelPrintArea
		this.labelPrintArea.Anchor = AnchorStyles.Left;
		this.labelPrintArea.AutoSize = true;
		this.labelPrintArea.Location = new Point(3, 6);
		this.labelPrintArea.Name = "labelPrintArea";
		this.labelPrintArea.Size = new Size(55, 13);
		this.labelPrintArea.TabIndex = 0;
		this.labelPrintArea.Text = "Print &area:";
		// labelPrintTitleRows
		this.labelPrintTitleRows.Anchor = AnchorStyles.Left;
		this.labelPrintTitleRows.AutoSize = true;
		this.labelPrintTitleRows.Location = new Point(3, 32);
		this.labelPrintTitleRows.Name = "labelPrintTitleRows";
		this.labelPrintTitleRows.Size = new Size(75, 13);
		this.labelPrintTitleRows.TabIndex = 2;
		this.labelPrintTitleRows.Text = "Print title &rows:";
		// labelPrintTitleColumns
		this.labelPrintTitleColumns.Anchor = AnchorStyles.Left;
		this.labelPrintTitleColumns.AutoSize = true;
		this.labelPrintTitleColumns.Location = new Point(3, 58);
		this.labelPrintTitleColumns.Name = "labelPrintTitleColumns";
		this.labelPrintTitleColumns.Size = new Size(92, 13);
		this.labelPrintTitleColumns.TabIndex = 4;
		this.labelPrintTitleColumns.Text = "Print title &columns:";
		// tableLayoutPanelComments
		this.tableLayoutPanelComments.AutoSize = true;
		this.tableLayoutPanelComments.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelComments.ColumnCount = 2;
		this.tableLayoutPanelComments.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelComments.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelComments.Controls.Add(this.labelComments, 0, 0);
		this.tableLayoutPanelComments.Controls.Add(this.comboBoxComments, 1, 0);
		this.tableLayoutPanelComments.Location = new Point(11, 202);
		this.tableLayoutPanelComments.Name = "tableLayoutPanelComments";
		this.tableLayoutPanelComments.RowCount = 1;
		this.tableLayoutPanelComments.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelComments.Size = new Size(251, 27);
		this.tableLayoutPanelComments.TabIndex = 4;
		// labelComments
		this.labelComments.Anchor = AnchorStyles.Right;
		this.labelComments.AutoSize = true;
		this.labelComments.Location = new Point(3, 7);
		this.labelComments.Name = "labelComments";
		this.labelComments.Size = new Size(59, 13);
		this.labelComments.TabIndex = 0;
		this.labelComments.Text = "Co&mments:";
		// comboBoxComments
		this.comboBoxComments.DropDownStyle = ComboBoxStyle.DropDownList;
		this.comboBoxComments.FormattingEnabled = true;
		this.comboBoxComments.Items.AddRange(new object[]
		{
			"None",
			"At end of worksheet",
			"As displayed on worksheet"
		});
		this.comboBoxComments.Location = new Point(68, 3);
		this.comboBoxComments.Name = "comboBoxComments";
		this.comboBoxComments.Size = new Size(180, 21);
		this.comboBoxComments.TabIndex = 1;
		this.comboBoxComments.SelectedIndexChanged += new EventHandler(this.comboBoxComments_SelectedIndexChanged);
		// PanelPageSetupSheet
		base.AutoScaleDimensions = new SizeF(6f, 13f);
		base.AutoScaleMode = AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelPageSetupSheet";
		base.Size = new Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelPrintOptions.ResumeLayout(false);
		this.tableLayoutPanelPrintOptions.PerformLayout();
		this.tableLayoutPanelPrint.ResumeLayout(false);
		this.tableLayoutPanelPrint.PerformLayout();
		this.tableLayoutPanelPageOrder.ResumeLayout(false);
		this.tableLayoutPanelPageOrder.PerformLayout();
		this.tableLayoutPanelPrintArea.ResumeLayout(false);
		this.tableLayoutPanelPrintArea.PerformLayout();
		this.tableLayoutPanelComments.ResumeLayout(false);
		this.tableLayoutPanelComments.PerformLayout();
		base.ResumeLayout(false);
	}
}
