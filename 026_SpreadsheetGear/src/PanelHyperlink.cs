/*
 * A WinForms panel for editing the hyperlink of a spreadsheet range. The "Link type" combo box
 * picks one of five link types; GetLinkType and SetLinkType map its index to a 볪 value and must
 * match the order of the combo items. LoadHyperlinkInfo copies the shared aep object into the text
 * boxes, and every text or type change writes the boxes back into aep through SaveHyperlinkInfo. 兓
 * checks that the chosen type's main field is filled in. 偌 then queues a 铙.뀪 command filled from
 * the boxes, or a 铙.鑭 command when the type is None and the range already has hyperlinks.
 */
using __n09e8e564a9eadc77183e5167;
using SpreadsheetGear;
using System;
using System.Windows.Forms;

internal class PanelHyperlink : 䨢
{
	private 쁇 webAddressGroup;

	private 쁇 emailAddressGroup;

	private 쁇 existingFileGroup;

	private 쁇 cellReferenceGroup;

	private System.ComponentModel.IContainer components;

	private TableLayoutPanel tableLayoutPanelMain;

	private Label labelTextToDisplay;

	private TextBox textBoxTextToDisplay;

	private Label labelScreenTip;

	private TextBox textBoxScreenTip;

	private Label labelLinkTo;

	private ComboBox comboBoxLinkTo;

	private TableLayoutPanel tableLayoutPanelEmailAddress;

	private Label labelEmailAddress;

	private Label labelEmailSubject;

	private TextBox textBoxEmailAddress;

	private TextBox textBoxEmailSubject;

	private TableLayoutPanel tableLayoutPanelExistingFile;

	private TableLayoutPanel tableLayoutPanelCurrentWorkbook;

	private Label labelFilename;

	private TextBox textBoxFilename;

	private Label labelCellReference;

	private TextBox textBoxCellReference;

	private TableLayoutPanel tableLayoutPanelWebAddress;

	private Label labelWebAddress;

	private TextBox textBoxWebAddress;

	private Label labelFilenameBookmark;

	private TextBox textBoxFilenameBookmark;

	private Label labelWebAddressBookmark;

	private TextBox textBoxWebAddressBookmark;

	private TableLayoutPanel tableLayoutPanelOptions;

	public PanelHyperlink()
		: this(null)
	{
	}

	/// <summary>
	/// Each of the four groups starts from its main text box and label, then adds the other boxes
	/// of that link type; the text-to-display and screen-tip boxes are added to all four groups.
	/// </summary>
	internal PanelHyperlink(絜 owner)
		: base(owner)
	{
		InitializeComponent();
		this.䴷();
		aep = new 訧();
		webAddressGroup = 訧(this.textBoxWebAddress, this.labelWebAddress, true);
		webAddressGroup.訧(textBoxWebAddressBookmark);
		webAddressGroup.訧(textBoxTextToDisplay);
		webAddressGroup.訧(textBoxScreenTip);
		emailAddressGroup = 訧(textBoxEmailAddress, this.labelEmailAddress, true);
		emailAddressGroup.訧(textBoxEmailSubject);
		emailAddressGroup.訧(textBoxTextToDisplay);
		emailAddressGroup.訧(textBoxScreenTip);
		existingFileGroup = 訧(textBoxFilename, labelFilename, true);
		existingFileGroup.訧(textBoxFilenameBookmark);
		existingFileGroup.訧(textBoxTextToDisplay);
		existingFileGroup.訧(textBoxScreenTip);
		cellReferenceGroup = 訧(this.textBoxCellReference, labelCellReference, true);
		cellReferenceGroup.訧(textBoxTextToDisplay);
		cellReferenceGroup.訧(textBoxScreenTip);
	}

	internal override void 举()
	{
		base.Enabled = this.轊().눸(鍦());
	}

	internal override void 佅()
	{
		// The boxes are refilled only when aep.訧(贼()) returns true, and decoding is on so an
		// e-mail address passes through く.謮 first.
		if (aep.訧(贼()))
		{
			LoadHyperlinkInfo(aep, true);
		}
	}

	private void LoadHyperlinkInfo(__n09e8e564a9eadc77183e5167.訧 info, bool decode)
	{
		// Every value starts as null, so boxes that the loaded link type does not use are cleared
		// by the assignments below.
		볪 linkType = 볪.None;
		string webAddress = null;
		string webAddressBookmark = null;
		string emailAddress = null;
		string emailSubject = null;
		string fileName = null;
		string fileBookmark = null;
		string cellReference = null;
		string textToDisplay = null;
		string screenTip = null;
		// Link fields are read only when info.遑 is set and the type is not None; the default
		// branch handles WebAddress and any other value.
		if (info.遑 && info.轊 != 볪.None)
		{
			linkType = info.轊;
			switch (linkType)
			{
			case 볪.EmailAddress:
				emailAddress = info.訧;
				if (decode)
				{
					emailAddress = く.謮(emailAddress);
				}
				emailSubject = info.謮;
				break;
			case 볪.ExistingFile:
				fileName = info.訧;
				fileBookmark = info.谵;
				break;
			case 볪.PlaceInThisWorkbook:
				cellReference = info.谵;
				break;
			default:
				webAddress = info.訧;
				webAddressBookmark = info.谵;
				break;
			}
			textToDisplay = info.蹃;
			screenTip = info.贼;
		}
		if (info.遑)
		{
			SetLinkType(linkType);
		}
		else
		{
			// Setting SelectedIndex to the value it already has raises no SelectedIndexChanged, so
			// when it was already -1 the layout is refreshed here by hand.
			int selectedIndex = comboBoxLinkTo.SelectedIndex;
			comboBoxLinkTo.SelectedIndex = -1;
			if (selectedIndex == -1)
			{
				UpdateLinkTypeLayout();
			}
		}
		this.textBoxWebAddress.Text = webAddress;
		textBoxWebAddressBookmark.Text = webAddressBookmark;
		textBoxEmailAddress.Text = emailAddress;
		textBoxEmailSubject.Text = emailSubject;
		textBoxFilename.Text = fileName;
		textBoxFilenameBookmark.Text = fileBookmark;
		this.textBoxCellReference.Text = cellReference;
		textBoxTextToDisplay.Text = textToDisplay;
		textBoxScreenTip.Text = screenTip;
		UpdateGroups();
	}

	/// <summary>
	/// Example: if the type is None and the range holds 2 hyperlinks, a 铙.鑭 command is queued; with
	/// 0 hyperlinks nothing is queued. Without a range, nothing happens.
	/// </summary>
	internal override void 偌(object argument)
	{
		if (HasRange())
		{
			if (GetLinkType() != 볪.None)
			{
				铙.뀪 command = new 铙.뀪(GetRange());
				SaveHyperlinkInfo(command.訧(), true);
				base.訧(command);
				return;
			}
			IHyperlinks hyperlinks = GetHyperlinks();
			if (hyperlinks.Count > 0)
			{
				铙.鑭 deleteCommand = new 铙.鑭(GetRange());
				base.訧(deleteCommand);
			}
		}
	}

	private void SaveHyperlinkInfo(__n09e8e564a9eadc77183e5167.訧 info, bool encode)
	{
		// 遑 is false only when no combo item is chosen (index -1).
		info.遑 = comboBoxLinkTo.SelectedIndex != -1;
		info.轊 = GetLinkType();
		// For None, the link fields of info keep whatever values they already had.
		if (info.轊 != 볪.None)
		{
			switch (info.轊)
			{
			case 볪.WebAddress:
				info.訧 = 쌸.訧(this.textBoxWebAddress, true);
				info.谵 = 쌸.訧(textBoxWebAddressBookmark, true);
				// Only web and e-mail addresses are encoded; the file name and cell reference are
				// stored as typed.
				if (encode)
				{
					info.訧 = く.谵(info.訧);
				}
				break;
			case 볪.EmailAddress:
				info.訧 = 쌸.訧(textBoxEmailAddress, true);
				info.謮 = 쌸.訧(textBoxEmailSubject, true);
				if (encode)
				{
					// The subject is passed to く.訧 together with the address, so the encoded value
					// depends on both.
					info.訧 = く.訧(info.訧, info.謮);
				}
				break;
			case 볪.ExistingFile:
				info.訧 = 쌸.訧(textBoxFilename, true);
				info.谵 = 쌸.訧(textBoxFilenameBookmark, true);
				break;
			case 볪.PlaceInThisWorkbook:
				info.谵 = 쌸.訧(this.textBoxCellReference, true);
				break;
			}
			info.贼 = 쌸.訧(textBoxScreenTip, true);
			info.蹃 = 쌸.訧(textBoxTextToDisplay, true);
		}
	}

	/// <summary>
	/// Returns true for None or no selection. Otherwise the main box of the chosen type must be
	/// non-empty; for PlaceInThisWorkbook with a range, 몸.訧 must also return non-null for the typed
	/// text.
	/// </summary>
	internal override bool 兓(object argument)
	{
		bool flag = true;
		switch (GetLinkType())
		{
		case 볪.WebAddress:
			flag = this.textBoxWebAddress.TextLength > 0;
			break;
		case 볪.EmailAddress:
			flag = textBoxEmailAddress.TextLength > 0;
			break;
		case 볪.ExistingFile:
			flag = textBoxFilename.TextLength > 0;
			break;
		case 볪.PlaceInThisWorkbook:
			flag = this.textBoxCellReference.TextLength > 0;
			if (flag && HasRange())
			{
				flag = 몸.訧(GetRange(), this.textBoxCellReference.Text) != null;
			}
			break;
		}
		return flag;
	}

	internal override 밇 卡()
	{
		return 밇.谵;
	}

	internal override string 䰰()
	{
		return "Select or enter hyperlink options";
	}

	private bool HasRange()
	{
		return 鍦().슨();
	}

	private IHyperlinks GetHyperlinks()
	{
		return GetRange().Hyperlinks;
	}

	private IRange GetRange()
	{
		return 鍦().__n80c36b9fda3038c4155341ff();
	}

	/// <summary>
	/// The indices follow the item order "None", "Web Address", "Email Address", "Existing File",
	/// "Place in This Workbook"; index -1 (nothing chosen) also gives None.
	/// </summary>
	private 볪 GetLinkType()
	{
		switch (comboBoxLinkTo.SelectedIndex)
		{
		case 0:
			return 볪.None;
		case 1:
			return 볪.WebAddress;
		case 2:
			return 볪.EmailAddress;
		case 3:
			return 볪.ExistingFile;
		case 4:
			return 볪.PlaceInThisWorkbook;
		default:
			return 볪.None;
		}
	}

	/// <summary>
	/// This is the inverse of GetLinkType; None and any value not listed select index 0.
	/// </summary>
	private void SetLinkType(볪 linkType)
	{
		int selectedIndex;
		switch (linkType)
		{
		default:
			selectedIndex = 0;
			break;
		case 볪.WebAddress:
			selectedIndex = 1;
			break;
		case 볪.EmailAddress:
			selectedIndex = 2;
			break;
		case 볪.ExistingFile:
			selectedIndex = 3;
			break;
		case 볪.PlaceInThisWorkbook:
			selectedIndex = 4;
			break;
		}
		comboBoxLinkTo.SelectedIndex = selectedIndex;
	}

	/// <summary>
	/// Only the chosen type's panel gets true as its second argument. When the type is None, the
	/// web-address panel also gets true, the options panel always does, and the third argument is
	/// false.
	/// </summary>
	private void UpdateLinkTypeLayout()
	{
		볪 linkType = GetLinkType();
		bool flag = linkType != 볪.None;
		쌸.訧(this.tableLayoutPanelWebAddress, !flag || linkType == 볪.WebAddress, flag);
		쌸.訧(tableLayoutPanelEmailAddress, linkType == 볪.EmailAddress, flag);
		쌸.訧(tableLayoutPanelExistingFile, linkType == 볪.ExistingFile, flag);
		쌸.訧(this.tableLayoutPanelCurrentWorkbook, linkType == 볪.PlaceInThisWorkbook, flag);
		쌸.訧(tableLayoutPanelOptions, true, flag);
		UpdateGroups();
	}

	private void UpdateGroups()
	{
		webAddressGroup.谵();
		emailAddressGroup.谵();
		existingFileGroup.谵();
		cellReferenceGroup.谵();
	}

	/// <summary>
	/// Switching to None also calls base.訧(sender). In every case the current boxes are then saved
	/// into aep.
	/// </summary>
	private void comboBoxLinkTo_SelectedIndexChanged(object sender, EventArgs e)
	{
		UpdateLinkTypeLayout();
		if (GetLinkType() == 볪.None)
		{
			base.訧(sender);
		}
		textBox_TextChanged(sender, e);
	}

	/// <summary>
	/// Each edit writes the boxes into aep without encoding, so aep always follows what the panel
	/// shows.
	/// </summary>
	private void textBox_TextChanged(object sender, EventArgs e)
	{
		SaveHyperlinkInfo(aep, false);
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing && components != null)
		{
			components.Dispose();
		}
		base.Dispose(disposing);
	}

	/// <summary>
	/// Each text box is wired here to textBox_TextChanged, and the combo box to
	/// comboBoxLinkTo_SelectedIndexChanged. Each sub-panel sits in its own row of the main table
	/// and spans both columns.
	/// </summary>
	private void InitializeComponent()
	{
		this.tableLayoutPanelMain = new TableLayoutPanel();
		this.tableLayoutPanelWebAddress = new TableLayoutPanel();
		this.labelWebAddress = new Label();
		this.textBoxWebAddress = new TextBox();
		this.labelWebAddressBookmark = new Label();
		this.textBoxWebAddressBookmark = new TextBox();
		this.labelLinkTo = new Label();
		this.tableLayoutPanelEmailAddress = new TableLayoutPanel();
		this.labelEmailAddress = new Label();
		this.labelEmailSubject = new Label();
		this.textBoxEmailAddress = new TextBox();
		this.textBoxEmailSubject = new TextBox();
		this.tableLayoutPanelExistingFile = new TableLayoutPanel();
		this.labelFilename = new Label();
		this.textBoxFilename = new TextBox();
		this.labelFilenameBookmark = new Label();
		this.textBoxFilenameBookmark = new TextBox();
		this.tableLayoutPanelCurrentWorkbook = new TableLayoutPanel();
		this.labelCellReference = new Label();
		this.textBoxCellReference = new TextBox();
		this.comboBoxLinkTo = new ComboBox();
		this.tableLayoutPanelOptions = new TableLayoutPanel();
		this.labelTextToDisplay = new Label();
		this.labelScreenTip = new Label();
		this.textBoxTextToDisplay = new TextBox();
		this.textBoxScreenTip = new TextBox();
		this.tableLayoutPanelMain.SuspendLayout();
		this.tableLayoutPanelWebAddress.SuspendLayout();
		this.tableLayoutPanelEmailAddress.SuspendLayout();
		this.tableLayoutPanelExistingFile.SuspendLayout();
		this.tableLayoutPanelCurrentWorkbook.SuspendLayout();
		this.tableLayoutPanelOptions.SuspendLayout();
		base.SuspendLayout();
		this.tableLayoutPanelMain.ColumnCount = 2;
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
		this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelWebAddress, 0, 5);
		this.tableLayoutPanelMain.Controls.Add(this.labelLinkTo, 0, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelEmailAddress, 0, 2);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelExistingFile, 0, 3);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelCurrentWorkbook, 0, 4);
		this.tableLayoutPanelMain.Controls.Add(this.comboBoxLinkTo, 1, 0);
		this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelOptions, 0, 7);
		this.tableLayoutPanelMain.Dock = DockStyle.Fill;
		this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
		this.tableLayoutPanelMain.Margin = new System.Windows.Forms.Padding(0);
		this.tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(280, 220);
		this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
		this.tableLayoutPanelMain.Padding = new System.Windows.Forms.Padding(8);
		this.tableLayoutPanelMain.RowCount = 8;
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 4f));
		this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelMain.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.TabIndex = 0;
		this.tableLayoutPanelWebAddress.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		this.tableLayoutPanelWebAddress.AutoSize = true;
		this.tableLayoutPanelWebAddress.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelWebAddress.ColumnCount = 1;
		this.tableLayoutPanelMain.SetColumnSpan(this.tableLayoutPanelWebAddress, 2);
		this.tableLayoutPanelWebAddress.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelWebAddress.Controls.Add(this.labelWebAddress, 0, 0);
		this.tableLayoutPanelWebAddress.Controls.Add(this.textBoxWebAddress, 0, 1);
		this.tableLayoutPanelWebAddress.Controls.Add(this.labelWebAddressBookmark, 0, 3);
		this.tableLayoutPanelWebAddress.Controls.Add(this.textBoxWebAddressBookmark, 0, 4);
		this.tableLayoutPanelWebAddress.Location = new System.Drawing.Point(11, 281);
		this.tableLayoutPanelWebAddress.Name = "tableLayoutPanelWebAddress";
		this.tableLayoutPanelWebAddress.RowCount = 5;
		this.tableLayoutPanelWebAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWebAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWebAddress.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelWebAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWebAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelWebAddress.Size = new System.Drawing.Size(458, 88);
		this.tableLayoutPanelWebAddress.TabIndex = 5;
		this.labelWebAddress.AutoSize = true;
		this.labelWebAddress.Location = new System.Drawing.Point(3, 0);
		this.labelWebAddress.Name = "labelWebAddress";
		this.labelWebAddress.Size = new System.Drawing.Size(73, 13);
		this.labelWebAddress.TabIndex = 0;
		this.labelWebAddress.Text = "W&eb address:";
		this.textBoxWebAddress.Dock = DockStyle.Fill;
		this.textBoxWebAddress.Location = new System.Drawing.Point(3, 16);
		this.textBoxWebAddress.Name = "textBoxWebAddress";
		this.textBoxWebAddress.Size = new System.Drawing.Size(452, 20);
		this.textBoxWebAddress.TabIndex = 1;
		this.textBoxWebAddress.TextChanged += textBox_TextChanged;
		this.labelWebAddressBookmark.AutoSize = true;
		this.labelWebAddressBookmark.Location = new System.Drawing.Point(3, 49);
		this.labelWebAddressBookmark.Name = "labelWebAddressBookmark";
		this.labelWebAddressBookmark.Size = new System.Drawing.Size(58, 13);
		this.labelWebAddressBookmark.TabIndex = 2;
		this.labelWebAddressBookmark.Text = "B&ookmark:";
		this.textBoxWebAddressBookmark.Dock = DockStyle.Fill;
		this.textBoxWebAddressBookmark.Location = new System.Drawing.Point(3, 65);
		this.textBoxWebAddressBookmark.Name = "textBoxWebAddressBookmark";
		this.textBoxWebAddressBookmark.Size = new System.Drawing.Size(452, 20);
		this.textBoxWebAddressBookmark.TabIndex = 3;
		this.textBoxWebAddressBookmark.TextChanged += textBox_TextChanged;
		this.labelLinkTo.Anchor = AnchorStyles.Left;
		this.labelLinkTo.AutoSize = true;
		this.labelLinkTo.Location = new System.Drawing.Point(11, 15);
		this.labelLinkTo.Name = "labelLinkTo";
		this.labelLinkTo.Size = new System.Drawing.Size(53, 13);
		this.labelLinkTo.TabIndex = 0;
		this.labelLinkTo.Text = "&Link type:";
		this.tableLayoutPanelEmailAddress.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		this.tableLayoutPanelEmailAddress.AutoSize = true;
		this.tableLayoutPanelEmailAddress.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelEmailAddress.ColumnCount = 1;
		this.tableLayoutPanelMain.SetColumnSpan(this.tableLayoutPanelEmailAddress, 2);
		this.tableLayoutPanelEmailAddress.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelEmailAddress.Controls.Add(this.labelEmailAddress, 0, 0);
		this.tableLayoutPanelEmailAddress.Controls.Add(this.labelEmailSubject, 0, 3);
		this.tableLayoutPanelEmailAddress.Controls.Add(this.textBoxEmailAddress, 0, 1);
		this.tableLayoutPanelEmailAddress.Controls.Add(this.textBoxEmailSubject, 0, 4);
		this.tableLayoutPanelEmailAddress.Location = new System.Drawing.Point(11, 48);
		this.tableLayoutPanelEmailAddress.Name = "tableLayoutPanelEmailAddress";
		this.tableLayoutPanelEmailAddress.RowCount = 5;
		this.tableLayoutPanelEmailAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelEmailAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelEmailAddress.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelEmailAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelEmailAddress.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelEmailAddress.Size = new System.Drawing.Size(458, 88);
		this.tableLayoutPanelEmailAddress.TabIndex = 2;
		this.labelEmailAddress.AutoSize = true;
		this.labelEmailAddress.Location = new System.Drawing.Point(3, 0);
		this.labelEmailAddress.Name = "labelEmailAddress";
		this.labelEmailAddress.Size = new System.Drawing.Size(78, 13);
		this.labelEmailAddress.TabIndex = 0;
		this.labelEmailAddress.Text = "&E-mail address:";
		this.labelEmailSubject.AutoSize = true;
		this.labelEmailSubject.Location = new System.Drawing.Point(3, 49);
		this.labelEmailSubject.Name = "labelEmailSubject";
		this.labelEmailSubject.Size = new System.Drawing.Size(46, 13);
		this.labelEmailSubject.TabIndex = 2;
		this.labelEmailSubject.Text = "S&ubject:";
		this.textBoxEmailAddress.Dock = DockStyle.Fill;
		this.textBoxEmailAddress.Location = new System.Drawing.Point(3, 16);
		this.textBoxEmailAddress.Name = "textBoxEmailAddress";
		this.textBoxEmailAddress.Size = new System.Drawing.Size(452, 20);
		this.textBoxEmailAddress.TabIndex = 1;
		this.textBoxEmailAddress.TextChanged += textBox_TextChanged;
		this.textBoxEmailSubject.Dock = DockStyle.Fill;
		this.textBoxEmailSubject.Location = new System.Drawing.Point(3, 65);
		this.textBoxEmailSubject.Name = "textBoxEmailSubject";
		this.textBoxEmailSubject.Size = new System.Drawing.Size(452, 20);
		this.textBoxEmailSubject.TabIndex = 3;
		this.textBoxEmailSubject.TextChanged += textBox_TextChanged;
		this.tableLayoutPanelExistingFile.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		this.tableLayoutPanelExistingFile.AutoSize = true;
		this.tableLayoutPanelExistingFile.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelExistingFile.ColumnCount = 1;
		this.tableLayoutPanelMain.SetColumnSpan(this.tableLayoutPanelExistingFile, 2);
		this.tableLayoutPanelExistingFile.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelExistingFile.Controls.Add(this.labelFilename, 0, 0);
		this.tableLayoutPanelExistingFile.Controls.Add(this.textBoxFilename, 0, 1);
		this.tableLayoutPanelExistingFile.Controls.Add(this.labelFilenameBookmark, 0, 3);
		this.tableLayoutPanelExistingFile.Controls.Add(this.textBoxFilenameBookmark, 0, 4);
		this.tableLayoutPanelExistingFile.Location = new System.Drawing.Point(11, 142);
		this.tableLayoutPanelExistingFile.Name = "tableLayoutPanelExistingFile";
		this.tableLayoutPanelExistingFile.RowCount = 5;
		this.tableLayoutPanelExistingFile.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelExistingFile.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelExistingFile.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelExistingFile.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelExistingFile.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelExistingFile.Size = new System.Drawing.Size(458, 88);
		this.tableLayoutPanelExistingFile.TabIndex = 3;
		this.labelFilename.AutoSize = true;
		this.labelFilename.Location = new System.Drawing.Point(3, 0);
		this.labelFilename.Name = "labelFilename";
		this.labelFilename.Size = new System.Drawing.Size(55, 13);
		this.labelFilename.TabIndex = 0;
		this.labelFilename.Text = "Fil&e name:";
		this.textBoxFilename.Dock = DockStyle.Fill;
		this.textBoxFilename.Location = new System.Drawing.Point(3, 16);
		this.textBoxFilename.Name = "textBoxFilename";
		this.textBoxFilename.Size = new System.Drawing.Size(452, 20);
		this.textBoxFilename.TabIndex = 1;
		this.textBoxFilename.TextChanged += textBox_TextChanged;
		this.labelFilenameBookmark.AutoSize = true;
		this.labelFilenameBookmark.Location = new System.Drawing.Point(3, 49);
		this.labelFilenameBookmark.Name = "labelFilenameBookmark";
		this.labelFilenameBookmark.Size = new System.Drawing.Size(58, 13);
		this.labelFilenameBookmark.TabIndex = 2;
		this.labelFilenameBookmark.Text = "B&ookmark:";
		this.textBoxFilenameBookmark.Dock = DockStyle.Fill;
		this.textBoxFilenameBookmark.Location = new System.Drawing.Point(3, 65);
		this.textBoxFilenameBookmark.Name = "textBoxFilenameBookmark";
		this.textBoxFilenameBookmark.Size = new System.Drawing.Size(452, 20);
		this.textBoxFilenameBookmark.TabIndex = 3;
		this.textBoxFilenameBookmark.TextChanged += textBox_TextChanged;
		this.tableLayoutPanelCurrentWorkbook.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		this.tableLayoutPanelCurrentWorkbook.AutoSize = true;
		this.tableLayoutPanelCurrentWorkbook.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelCurrentWorkbook.ColumnCount = 1;
		this.tableLayoutPanelMain.SetColumnSpan(this.tableLayoutPanelCurrentWorkbook, 2);
		this.tableLayoutPanelCurrentWorkbook.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelCurrentWorkbook.Controls.Add(this.labelCellReference, 0, 0);
		this.tableLayoutPanelCurrentWorkbook.Controls.Add(this.textBoxCellReference, 0, 1);
		this.tableLayoutPanelCurrentWorkbook.Location = new System.Drawing.Point(11, 236);
		this.tableLayoutPanelCurrentWorkbook.Name = "tableLayoutPanelCurrentWorkbook";
		this.tableLayoutPanelCurrentWorkbook.RowCount = 2;
		this.tableLayoutPanelCurrentWorkbook.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelCurrentWorkbook.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelCurrentWorkbook.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelCurrentWorkbook.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelCurrentWorkbook.Size = new System.Drawing.Size(458, 39);
		this.tableLayoutPanelCurrentWorkbook.TabIndex = 4;
		this.labelCellReference.AutoSize = true;
		this.labelCellReference.Location = new System.Drawing.Point(3, 0);
		this.labelCellReference.Name = "labelCellReference";
		this.labelCellReference.Size = new System.Drawing.Size(154, 13);
		this.labelCellReference.TabIndex = 0;
		this.labelCellReference.Text = "C&ell reference or defined name:";
		this.textBoxCellReference.Dock = DockStyle.Fill;
		this.textBoxCellReference.Location = new System.Drawing.Point(3, 16);
		this.textBoxCellReference.Name = "textBoxCellReference";
		this.textBoxCellReference.Size = new System.Drawing.Size(452, 20);
		this.textBoxCellReference.TabIndex = 1;
		this.textBoxCellReference.TextChanged += textBox_TextChanged;
		this.comboBoxLinkTo.DropDownStyle = ComboBoxStyle.DropDownList;
		this.comboBoxLinkTo.FormattingEnabled = true;
		this.comboBoxLinkTo.Items.AddRange(new object[5] { "None", "Web Address", "Email Address", "Existing File", "Place in This Workbook" });
		this.comboBoxLinkTo.Location = new System.Drawing.Point(70, 11);
		this.comboBoxLinkTo.Name = "comboBoxLinkTo";
		this.comboBoxLinkTo.Size = new System.Drawing.Size(165, 21);
		this.comboBoxLinkTo.TabIndex = 1;
		this.comboBoxLinkTo.SelectedIndexChanged += comboBoxLinkTo_SelectedIndexChanged;
		this.tableLayoutPanelOptions.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
		this.tableLayoutPanelOptions.AutoSize = true;
		this.tableLayoutPanelOptions.AutoSizeMode = AutoSizeMode.GrowAndShrink;
		this.tableLayoutPanelOptions.ColumnCount = 1;
		this.tableLayoutPanelMain.SetColumnSpan(this.tableLayoutPanelOptions, 2);
		this.tableLayoutPanelOptions.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
		this.tableLayoutPanelOptions.Controls.Add(this.labelTextToDisplay, 0, 0);
		this.tableLayoutPanelOptions.Controls.Add(this.labelScreenTip, 0, 3);
		this.tableLayoutPanelOptions.Controls.Add(this.textBoxTextToDisplay, 0, 1);
		this.tableLayoutPanelOptions.Controls.Add(this.textBoxScreenTip, 0, 4);
		this.tableLayoutPanelOptions.Location = new System.Drawing.Point(11, 379);
		this.tableLayoutPanelOptions.Name = "tableLayoutPanelOptions";
		this.tableLayoutPanelOptions.RowCount = 5;
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle());
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelOptions.RowStyles.Add(new RowStyle(SizeType.Absolute, 20f));
		this.tableLayoutPanelOptions.Size = new System.Drawing.Size(458, 88);
		this.tableLayoutPanelOptions.TabIndex = 6;
		this.labelTextToDisplay.AutoSize = true;
		this.labelTextToDisplay.Location = new System.Drawing.Point(3, 0);
		this.labelTextToDisplay.Name = "labelTextToDisplay";
		this.labelTextToDisplay.Size = new System.Drawing.Size(78, 13);
		this.labelTextToDisplay.TabIndex = 0;
		this.labelTextToDisplay.Text = "&Text to display:";
		this.labelScreenTip.AutoSize = true;
		this.labelScreenTip.Location = new System.Drawing.Point(3, 49);
		this.labelScreenTip.Name = "labelScreenTip";
		this.labelScreenTip.Size = new System.Drawing.Size(58, 13);
		this.labelScreenTip.TabIndex = 2;
		this.labelScreenTip.Text = "Screen ti&p:";
		this.textBoxTextToDisplay.Dock = DockStyle.Fill;
		this.textBoxTextToDisplay.Location = new System.Drawing.Point(3, 16);
		this.textBoxTextToDisplay.Name = "textBoxTextToDisplay";
		this.textBoxTextToDisplay.Size = new System.Drawing.Size(452, 20);
		this.textBoxTextToDisplay.TabIndex = 1;
		this.textBoxTextToDisplay.TextChanged += textBox_TextChanged;
		this.textBoxScreenTip.Dock = DockStyle.Fill;
		this.textBoxScreenTip.Location = new System.Drawing.Point(3, 65);
		this.textBoxScreenTip.Name = "textBoxScreenTip";
		this.textBoxScreenTip.Size = new System.Drawing.Size(452, 20);
		this.textBoxScreenTip.TabIndex = 3;
		this.textBoxScreenTip.TextChanged += textBox_TextChanged;
		base.AutoScaleDimensions = new System.Drawing.SizeF(6f, 13f);
		base.AutoScaleMode = AutoScaleMode.Font;
		base.Controls.Add(this.tableLayoutPanelMain);
		base.Name = "PanelHyperlink";
		base.Size = new System.Drawing.Size(480, 480);
		this.tableLayoutPanelMain.ResumeLayout(false);
		this.tableLayoutPanelMain.PerformLayout();
		this.tableLayoutPanelWebAddress.ResumeLayout(false);
		this.tableLayoutPanelWebAddress.PerformLayout();
		this.tableLayoutPanelEmailAddress.ResumeLayout(false);
		this.tableLayoutPanelEmailAddress.PerformLayout();
		this.tableLayoutPanelExistingFile.ResumeLayout(false);
		this.tableLayoutPanelExistingFile.PerformLayout();
		this.tableLayoutPanelCurrentWorkbook.ResumeLayout(false);
		this.tableLayoutPanelCurrentWorkbook.PerformLayout();
		this.tableLayoutPanelOptions.ResumeLayout(false);
		this.tableLayoutPanelOptions.PerformLayout();
		base.ResumeLayout(false);
	}
}
