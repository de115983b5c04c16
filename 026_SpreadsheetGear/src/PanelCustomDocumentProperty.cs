/*
 * Edits one custom document property's value and type. SetDocumentProperty stores the property and
 * refreshes the panel, and LoadValues shows the stored value through ShowValue. ShowValue picks
 * the type entry from the value's runtime type and shows one matching editor: the Yes/No radio
 * pair, the date picker or the text box. User edits reach OnValueControlChanged and then
 * ApplyControl, which turns the edited control into a value. ApplyValue then coerces that value
 * and issues a SetCustomPropertyValueCommand only when it differs from the stored one. Changing
 * the type converts the stored value to the new kind through ConvertValue.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

internal class PanelCustomDocumentProperty : OptionsPanelBase
{
	/// <summary>
	/// Member order must match the order of comboBoxType's items (Text, Date, Number, Yes or no),
	/// because Kind casts SelectedIndex straight to this enum.
	/// </summary>
	private enum PropertyKind
	{
		Text,
		Date,
		Number,
		YesNo
	}

	private DocumentProperty documentProperty;

	private readonly TextChangeTracker valueTextTracker;

	/// <summary>
	/// Set while ShowValue writes to the controls, so the change events those writes raise are not
	/// reported as user edits.
	/// </summary>
	private bool updating;

	private IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private LabelSeparatorControl lineLabelProperty;

	private TableLayoutPanel tableLayoutPanelFormula;

	private Label labelValue;

	private TextBox textBoxValue;

	private Label labelType;

	private ComboBox comboBoxType;

	private TableLayoutPanel tableLayoutPanelValue;

	private PanelRadioButton radioButtonYes;

	private PanelRadioButton radioButtonNo;

	private DateTimePicker dateTimePickerValue;

	public PanelCustomDocumentProperty()
		: this((DesignerContext)null)
	{
	}

	internal PanelCustomDocumentProperty(DesignerContext context)
		: base(context)
	{
		InitializeComponent();
		InitializePanel();
		valueTextTracker = TrackTextChanges(textBoxValue, true);
		textBoxValue.MaxLength = 32767;
		dateTimePickerValue.MinDate = DocumentProperty.MinimumDate();
		dateTimePickerValue.MaxDate = DocumentProperty.MaximumDate();
		// The picker shows date and time using the workbook set's culture patterns, not the thread
		// culture.
		DateTimeFormatInfo dateTimeFormat = ((DesignerHost)GetHost()).GetWorkbookSet().GetCulture().DateTimeFormat;
		dateTimePickerValue.CustomFormat = dateTimeFormat.ShortDatePattern + " " + dateTimeFormat.LongTimePattern;
	}

	private WorkbookImpl Workbook
	{
		get
		{
			return documentProperty.GetWorkbook();
		}
	}

	private PropertyKind Kind
	{
		get
		{
			return (PropertyKind)comboBoxType.SelectedIndex;
		}
		set
		{
			// The guard avoids raising SelectedIndexChanged when the kind is already selected.
			if (Kind != value)
			{
				comboBoxType.SelectedIndex = (int)value;
			}
		}
	}

	/// <summary>
	/// Fallback for ConvertValue when a conversion yields null, e.g. 0 for Number.
	/// </summary>
	private object DefaultValue
	{
		get
		{
			switch (Kind)
			{
			case PropertyKind.Date:
				return DocumentProperty.DefaultDate();
			case PropertyKind.Number:
				return 0;
			case PropertyKind.YesNo:
				return true;
			default:
				return string.Empty;
			}
		}
	}

	internal void SetDocumentProperty(SpreadsheetGear.IDocumentProperty property)
	{
		documentProperty = (DocumentProperty)property;
		UpdatePanel();
	}

	internal override void LoadValues()
	{
		ShowValue(documentProperty.GetValue());
		if (textBoxValue.Visible)
		{
			valueTextTracker.Reset();
		}
	}

	/// <summary>
	/// Converts the stored value to the newly selected Kind. Strings are reparsed, so "abc" under
	/// Number gives null and then DefaultValue 0. A bool true becomes "Yes" as Text, 1 as Number
	/// and the default date as Date. A DateTime becomes a date serial (per Date1904) as Number, and
	/// true as Yes or no.
	/// </summary>
	private object ConvertValue(object value)
	{
		if (value is string)
		{
			value = ParseText((string)value);
		}
		else if (value is DateTime)
		{
			DateTime dateTime = ((DateTime)value).ToLocalTime();
			switch (Kind)
			{
			case PropertyKind.Number:
				value = ConvertNumber(DateSerial.FromTicks(dateTime.Ticks, Workbook.Date1904));
				break;
			case PropertyKind.Text:
				value = dateTime.ToShortDateString() + " " + dateTime.ToLongTimeString();
				break;
			default:
				value = true;
				break;
			case PropertyKind.Date:
				break;
			}
		}
		else if (value is int)
		{
			value = ConvertNumber((int)value);
		}
		else if (value is double)
		{
			value = ConvertNumber((double)value);
		}
		else if (value is bool)
		{
			bool flag = (bool)value;
			switch (Kind)
			{
			case PropertyKind.Text:
				value = (flag ? "Yes" : "No");
				break;
			case PropertyKind.Date:
				value = DocumentProperty.DefaultDate();
				break;
			case PropertyKind.Number:
				value = (flag ? 1 : 0);
				break;
			}
		}
		return value ?? DefaultValue;
	}

	internal override void ApplyControl(object control)
	{
		object obj = null;
		if (control == textBoxValue)
		{
			obj = ParseText(textBoxValue.Text);
		}
		else if (control == comboBoxType)
		{
			obj = ConvertValue(documentProperty.GetValue());
		}
		else if (control == radioButtonNo)
		{
			// Each radio handler sets its partner explicitly, and the value applied is always
			// Yes's checked state.
			bool @checked = !radioButtonNo.Checked;
			radioButtonYes.Checked = @checked;
			obj = @checked;
		}
		else if (control == radioButtonYes)
		{
			bool checked2 = radioButtonYes.Checked;
			radioButtonNo.Checked = !checked2;
			obj = checked2;
		}
		else if (control == dateTimePickerValue)
		{
			obj = dateTimePickerValue.Value;
		}
		ApplyValue(obj, true);
	}

	/// <summary>
	/// Parses the text box whatever the control is, applies without redisplaying, and fails when
	/// the text does not parse for the current kind.
	/// </summary>
	internal override bool ValidateControl(object control)
	{
		object obj = ParseText(textBoxValue.Text);
		ApplyValue(obj, false);
		return obj != null;
	}

	/// <summary>
	/// Shapes a number for the current kind. Under Number, whole values become int and others stay
	/// double, e.g. 3.0 gives 3 and 2.5 stays 2.5. Under Date, the number must be a valid serial or
	/// the result stays null. Under Yes or no, any nonzero value is true. A result that
	/// TryCoerceValue rejects returns null.
	/// </summary>
	private object ConvertNumber(double number)
	{
		object obj = null;
		if (DoubleHelper.TryNormalize(ref number))
		{
			switch (Kind)
			{
			case PropertyKind.Text:
				obj = FormatNumber(number);
				break;
			case PropertyKind.Number:
			{
				int num2 = (int)number;
				if ((double)num2 == number)
				{
					obj = num2;
				}
				else
				{
					obj = number;
				}
				break;
			}
			case PropertyKind.Date:
				if (DateSerial.IsValid(number, Workbook.Date1904))
				{
					obj = new DateTime(DateSerial.ToTicks(number, Workbook.Date1904), DateTimeKind.Local);
				}
				break;
			default:
				obj = number != 0.0;
				break;
			}
		}
		if (!DocumentProperty.TryCoerceValue(ref obj, false, false))
		{
			return null;
		}
		return obj;
	}

	private string FormatNumber(double number)
	{
		FormatContext obj = Workbook.FormatContext;
		// The workbook's FormatContext builder is shared, so it is cleared before each use.
		obj.Builder.Clear();
		obj.Builder.AppendNumber(number, Workbook.GetNumberFormat());
		return obj.Builder.ToString();
	}

	/// <summary>
	/// Parses text by the current kind. Number uses the panel's parse settings and goes through
	/// ConvertNumber, while Date and Yes or no parse against the workbook. The result is null when
	/// parsing or coercion fails.
	/// </summary>
	private object ParseText(string text)
	{
		object obj = null;
		switch (Kind)
		{
		case PropertyKind.Text:
			obj = text;
			break;
		case PropertyKind.Number:
		{
			double number;
			if (ControlHelper.TryParse(GetParseSettings(), text, out number))
			{
				obj = ConvertNumber(number);
			}
			break;
		}
		case PropertyKind.Date:
		{
			DateTime date;
			if (ControlHelper.TryParse(Workbook, text, out date))
			{
				obj = date;
			}
			break;
		}
		default:
		{
			bool flag;
			if (ControlHelper.TryParse(Workbook, text, out flag))
			{
				obj = flag;
			}
			break;
		}
		}
		if (!DocumentProperty.TryCoerceValue(ref obj, false, false))
		{
			return null;
		}
		return obj;
	}

	private bool IsCurrentValue(object value)
	{
		object obj = documentProperty.GetValue();
		// Widening ints to double makes 1 and 1.0 compare equal, so changing only the
		// representation issues no command.
		if (value is int)
		{
			value = (double)(int)value;
		}
		if (obj is int)
		{
			obj = (double)(int)obj;
		}
		return value.Equals(obj);
	}

	/// <summary>
	/// When the coerced value equals the stored one, no command is issued, and with showValue the
	/// value is redisplayed. For example, typing "1.0" under Number parses to int 1 and is shown
	/// again in the workbook's number format.
	/// </summary>
	private void ApplyValue(object value, bool showValue = true)
	{
		if (DocumentProperty.TryCoerceValue(ref value, false, false))
		{
			if (!IsCurrentValue(value))
			{
				PanelCommands.SetCustomPropertyValueCommand command = new PanelCommands.SetCustomPropertyValueCommand(Workbook, documentProperty, value);
				ExecuteCommand(command);
			}
			else if (showValue)
			{
				ShowValue(value);
			}
		}
	}

	internal override string StatusText
	{
		get
		{
			return $"Set custom document property options, or right click {documentProperty.GetName()} for available actions";
		}
	}

	/// <summary>
	/// Chooses Kind and the visible editor from the value's runtime type. A null or any other type
	/// leaves all four editors hidden. DateTime values are shown in local time.
	/// </summary>
	private void ShowValue(object value)
	{
		updating = true;
		string text = null;
		bool visible = false;
		bool visible2 = false;
		if (value is string)
		{
			Kind = PropertyKind.Text;
			text = (string)value;
		}
		else if (value is int)
		{
			Kind = PropertyKind.Number;
			text = FormatNumber((int)value);
		}
		else if (value is double)
		{
			Kind = PropertyKind.Number;
			text = FormatNumber((double)value);
		}
		else if (value is bool)
		{
			Kind = PropertyKind.YesNo;
			visible = true;
			bool flag = (bool)value;
			if (radioButtonYes.Checked != flag)
			{
				radioButtonYes.Checked = flag;
			}
			if (radioButtonNo.Checked != !flag)
			{
				radioButtonNo.Checked = !flag;
			}
		}
		else if (value is DateTime)
		{
			Kind = PropertyKind.Date;
			visible2 = true;
			dateTimePickerValue.Value = ((DateTime)value).ToLocalTime();
		}
		ControlHelper.SetVisible(radioButtonNo, visible, true);
		ControlHelper.SetVisible(radioButtonYes, visible, true);
		ControlHelper.SetVisible(dateTimePickerValue, visible2, true);
		ControlHelper.SetVisible(textBoxValue, text != null, true);
		// Assigning only on a difference avoids a redundant TextChanged.
		if (text != null && textBoxValue.Text != text)
		{
			textBoxValue.Text = text;
		}
		updating = false;
	}

	private void OnValueControlChanged(object sender, EventArgs e)
	{
		if (!updating)
		{
			NotifyControlChanged(sender);
		}
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	private void InitializeComponent()
	{
		tableLayoutPanelMain = new System.Windows.Forms.TableLayoutPanel();
		lineLabelProperty = new LabelSeparatorControl();
		tableLayoutPanelFormula = new System.Windows.Forms.TableLayoutPanel();
		comboBoxType = new System.Windows.Forms.ComboBox();
		labelValue = new System.Windows.Forms.Label();
		tableLayoutPanelValue = new System.Windows.Forms.TableLayoutPanel();
		radioButtonYes = new PanelRadioButton();
		radioButtonNo = new PanelRadioButton();
		textBoxValue = new System.Windows.Forms.TextBox();
		dateTimePickerValue = new System.Windows.Forms.DateTimePicker();
		labelType = new System.Windows.Forms.Label();
		tableLayoutPanelMain.SuspendLayout();
		tableLayoutPanelFormula.SuspendLayout();
		tableLayoutPanelValue.SuspendLayout();
		SuspendLayout();
		tableLayoutPanelMain.ColumnCount = 1;
		tableLayoutPanelMain.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelMain.Controls.Add(lineLabelProperty, 0, 0);
		tableLayoutPanelMain.Controls.Add(tableLayoutPanelFormula, 0, 1);
		tableLayoutPanelMain.Dock = System.Windows.Forms.DockStyle.Fill;
		tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(280, 220);
		tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8, 5, 8, 8);
		tableLayoutPanelMain.RowCount = 2;
		tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelMain.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelMain.Size = new System.Drawing.Size(420, 320);
		tableLayoutPanelMain.TabIndex = 0;
		lineLabelProperty.Dock = System.Windows.Forms.DockStyle.Top;
		lineLabelProperty.Location = new System.Drawing.Point(11, 8);
		lineLabelProperty.Name = "lineLabelProperty";
		lineLabelProperty.Size = new System.Drawing.Size(398, 15);
		lineLabelProperty.TabIndex = 0;
		lineLabelProperty.TabStop = false;
		lineLabelProperty.Text = "Custom document property";
		tableLayoutPanelFormula.ColumnCount = 2;
		tableLayoutPanelFormula.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		tableLayoutPanelFormula.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelFormula.Controls.Add(comboBoxType, 1, 1);
		tableLayoutPanelFormula.Controls.Add(labelValue, 0, 3);
		tableLayoutPanelFormula.Controls.Add(tableLayoutPanelValue, 1, 3);
		tableLayoutPanelFormula.Controls.Add(labelType, 0, 1);
		tableLayoutPanelFormula.Dock = System.Windows.Forms.DockStyle.Fill;
		tableLayoutPanelFormula.Location = new System.Drawing.Point(11, 29);
		tableLayoutPanelFormula.Name = "tableLayoutPanelFormula";
		tableLayoutPanelFormula.RowCount = 5;
		tableLayoutPanelFormula.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 5f));
		tableLayoutPanelFormula.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelFormula.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10f));
		tableLayoutPanelFormula.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelFormula.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelFormula.Size = new System.Drawing.Size(398, 280);
		tableLayoutPanelFormula.TabIndex = 1;
		comboBoxType.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems;
		comboBoxType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
		comboBoxType.Items.AddRange(new object[4]
		{
			"Text",
			"Date",
			"Number",
			"Yes or no"
		});
		comboBoxType.Location = new System.Drawing.Point(46, 8);
		comboBoxType.MaxDropDownItems = 4;
		comboBoxType.Name = "comboBoxType";
		comboBoxType.Size = new System.Drawing.Size(120, 21);
		comboBoxType.TabIndex = 1;
		comboBoxType.SelectedIndexChanged += new System.EventHandler(OnValueControlChanged);
		labelValue.Anchor = System.Windows.Forms.AnchorStyles.Left;
		labelValue.AutoSize = true;
		labelValue.Location = new System.Drawing.Point(3, 48);
		labelValue.Name = "labelValue";
		labelValue.Size = new System.Drawing.Size(37, 13);
		labelValue.TabIndex = 2;
		labelValue.Text = "&Value:";
		tableLayoutPanelValue.Anchor = System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
		tableLayoutPanelValue.AutoSize = true;
		tableLayoutPanelValue.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		tableLayoutPanelValue.ColumnCount = 5;
		tableLayoutPanelValue.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		tableLayoutPanelValue.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		tableLayoutPanelValue.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
		tableLayoutPanelValue.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100f));
		tableLayoutPanelValue.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 15f));
		tableLayoutPanelValue.Controls.Add(radioButtonYes, 0, 0);
		tableLayoutPanelValue.Controls.Add(radioButtonNo, 1, 0);
		tableLayoutPanelValue.Controls.Add(textBoxValue, 3, 0);
		tableLayoutPanelValue.Controls.Add(dateTimePickerValue, 2, 0);
		tableLayoutPanelValue.Location = new System.Drawing.Point(43, 42);
		tableLayoutPanelValue.Margin = new System.Windows.Forms.Padding(0);
		tableLayoutPanelValue.Name = "tableLayoutPanelValue";
		tableLayoutPanelValue.RowCount = 1;
		tableLayoutPanelValue.RowStyles.Add(new System.Windows.Forms.RowStyle());
		tableLayoutPanelValue.Size = new System.Drawing.Size(355, 26);
		tableLayoutPanelValue.TabIndex = 3;
		radioButtonYes.Anchor = System.Windows.Forms.AnchorStyles.Left;
		radioButtonYes.AutoSize = true;
		radioButtonYes.Location = new System.Drawing.Point(3, 4);
		radioButtonYes.Name = "radioButtonYes";
		radioButtonYes.Size = new System.Drawing.Size(43, 17);
		radioButtonYes.TabIndex = 0;
		radioButtonYes.TabStop = true;
		radioButtonYes.Text = "&Yes";
		radioButtonYes.UseVisualStyleBackColor = true;
		radioButtonYes.CheckedChanged += new System.EventHandler(OnValueControlChanged);
		radioButtonNo.Anchor = System.Windows.Forms.AnchorStyles.Left;
		radioButtonNo.AutoSize = true;
		radioButtonNo.Location = new System.Drawing.Point(52, 4);
		radioButtonNo.Name = "radioButtonNo";
		radioButtonNo.Size = new System.Drawing.Size(39, 17);
		radioButtonNo.TabIndex = 1;
		radioButtonNo.TabStop = true;
		radioButtonNo.Text = "&No";
		radioButtonNo.UseVisualStyleBackColor = true;
		radioButtonNo.CheckedChanged += new System.EventHandler(OnValueControlChanged);
		textBoxValue.Dock = System.Windows.Forms.DockStyle.Fill;
		textBoxValue.Location = new System.Drawing.Point(267, 3);
		textBoxValue.Name = "textBoxValue";
		textBoxValue.Size = new System.Drawing.Size(70, 20);
		textBoxValue.TabIndex = 3;
		dateTimePickerValue.Dock = System.Windows.Forms.DockStyle.Fill;
		dateTimePickerValue.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
		dateTimePickerValue.Location = new System.Drawing.Point(97, 3);
		dateTimePickerValue.Name = "dateTimePickerValue";
		dateTimePickerValue.Size = new System.Drawing.Size(164, 20);
		dateTimePickerValue.TabIndex = 2;
		dateTimePickerValue.ValueChanged += new System.EventHandler(OnValueControlChanged);
		labelType.Anchor = System.Windows.Forms.AnchorStyles.Left;
		labelType.AutoSize = true;
		labelType.Location = new System.Drawing.Point(3, 12);
		labelType.Name = "labelType";
		labelType.Size = new System.Drawing.Size(34, 13);
		labelType.TabIndex = 0;
		labelType.Text = "Type:";
		AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		Controls.Add(tableLayoutPanelMain);
		Name = "PanelCustomDocumentProperty";
		Size = new System.Drawing.Size(420, 320);
		tableLayoutPanelMain.ResumeLayout(false);
		tableLayoutPanelFormula.ResumeLayout(false);
		tableLayoutPanelFormula.PerformLayout();
		tableLayoutPanelValue.ResumeLayout(false);
		tableLayoutPanelValue.PerformLayout();
		ResumeLayout(false);
	}
}
