/*
 * Edits a printable's left, center and right page headers in three multiline text boxes, with
 * Print, Print Preview and Insert Picture buttons beside them. SetPrintable stores the target and
 * calls NotifyOfUpdate. UpdateControlsFromPageSetup loads the three header strings into the boxes,
 * or blanks them with no target. The box that last received focus is where Insert Picture writes
 * "&G" and records a picture file. OnUpdateValue(object) stores the box's text as the matching
 * header, then adds the recorded file to that header's picture when "&G" is present, or deletes
 * the picture when it is absent.
 */
using System;
using System.Windows.Forms;
using SpreadsheetGear.Printing;

namespace SpreadsheetGear.Dialogs.PageSetup
{
	class PanelPageSetupHeader : PanelPageSetupHeaderFooter
	{
		IPrintable printable;
		Validator leftv;
		Validator centerv;
		Validator rightv;
		/// <summary>
		/// Insert target for "&amp;G". It is set on GotFocus and kept after focus moves to the
		/// Insert Picture button.
		/// </summary>
		TextBox activeTextBox;
		/// <summary>
		/// Picture file awaiting the next OnUpdateValue(object) call for any box, which consumes it
		/// and resets it to null.
		/// </summary>
		string pictureFilename;

		private System.ComponentModel.IContainer components = null;
		private TableLayoutPanel tableLayoutPanelMain;
		private TableLayoutPanel tableLayoutPanelPrint;
		private Button buttonPrintPreview;
		private Button buttonPrint;
		private Label labelLeft;
		private Label labelCenter;
		private Label labelRight;
		private TextBox textBoxLeft;
		private TextBox textBoxCenter;
		private TextBox textBoxRight;
		private Button button_InsertPicture;

		public PanelPageSetupHeader() : this(null)
		{
		}

		internal PanelPageSetupHeader(Root root) : base(root)
		{
			InitializeComponent();
			SetStrings();
			leftv = CreateValidator(textBoxLeft, false);
			centerv = CreateValidator(textBoxCenter, false);
			rightv = CreateValidator(textBoxRight, false);
			textBoxLeft.GotFocus += new EventHandler(OnGotFocus);
			textBoxCenter.GotFocus += new EventHandler(OnGotFocus);
			textBoxRight.GotFocus += new EventHandler(OnGotFocus);
			textBoxLeft.TextChanged += OnTextChanged;
			textBoxCenter.TextChanged += OnTextChanged;
			textBoxRight.TextChanged += OnTextChanged;
		}

		internal override void UpdateEnabled()
		{
			base.UpdateEnabled();
			// With no printable the panel remains disabled, even if the base enabled it.
			this.Enabled &= HasPageSetup;
		}

		internal void SetPrintable(IPrintable printable)
		{
			this.printable = printable;
			NotifyOfUpdate();
		}

		internal override void UpdateControlsFromPageSetup()
		{
			string left;
			string center;
			string right;
			if (HasPageSetup)
			{
				left = PageSetup.LeftHeader;
				center = PageSetup.CenterHeader;
				right = PageSetup.RightHeader;
			}
			else
			{
				right = center = left = string.Empty;
			}
			textBoxLeft.Text = left;
			textBoxCenter.Text = center;
			textBoxRight.Text = right;
			// Called explicitly because setting Text to its current value does not raise
			// TextChanged.
			OnTextChanged();
		}

		private void OnGotFocus(object sender, EventArgs e)
		{
			activeTextBox = sender as TextBox;
			OnTextChanged();
		}

		private void OnTextChanged(object sender, EventArgs e)
		{
			OnTextChanged();
		}

		private void OnTextChanged()
		{
			if (activeTextBox == null || this.ActiveControl == null)
			{
				button_InsertPicture.Enabled = false;
			}
			else
			{
				// Only one "&G" per section: "&D &T" enables the button, while "&G" anywhere in
				// the text disables it.
				button_InsertPicture.Enabled = !activeTextBox.Text.Contains("&G");
			}
		}

		internal override void OnUpdateValue(object sender)
		{
			if (HasPageSetup)
			{
				if (sender == textBoxLeft)
				{
					PageSetup.LeftHeader = textBoxLeft.Text;
					// The header is read back from the page setup after assignment, and that
					// stored value decides whether "&G" is present.
					OnUpdateValue(PageSetup.LeftHeader, PageSetup.LeftHeaderPicture);
				}
				else if (sender == textBoxCenter)
				{
					PageSetup.CenterHeader = textBoxCenter.Text;
					OnUpdateValue(PageSetup.CenterHeader, PageSetup.CenterHeaderPicture);
				}
				else if (sender == textBoxRight)
				{
					PageSetup.RightHeader = textBoxRight.Text;
					OnUpdateValue(PageSetup.RightHeader, PageSetup.RightHeaderPicture);
				}
			}
		}

		void OnUpdateValue(string textBoxText, IGraphic graphic)
		{
			if (textBoxText.Contains("&G"))
			{
				if (!string.IsNullOrEmpty(pictureFilename))
					graphic.Add(pictureFilename);
			}
			else
				graphic.Delete();
			// Reset whatever the branch, so the file cannot leak into a later update of a
			// different header box.
			pictureFilename = null;
		}

		internal override bool IsValid(object sender)
		{
			return true;
		}

		internal override string StatusBarText
		{
			get
			{
				return "Select or enter page setup options";
			}
		}

		bool HasPageSetup
		{
			get
			{
				return null != printable;
			}
		}

		IPageSetup PageSetup
		{
			get
			{
				return PageSetupUtil.GetPageSetup(printable);
			}
		}

		private void PrintMenuItem_Click(object sender, EventArgs e)
		{
			OnPrint(printable, false, true);
		}

		private void PreviewButton_Click(object sender, EventArgs e)
		{
			OnPrint(printable, true, false);
		}

		#region Insert Picture Button Handler

		private void insertPictureMenuItem_Click(object sender, EventArgs e)
		{
			TextBox tbox = activeTextBox;
			// The selection is captured before the browse dialog and reapplied after Focus. When a
			// file is picked, "&G" overwrites it and the caret moves past it: start 0, length 0
			// becomes start 2, length 0.
			int start = tbox.SelectionStart;
			int length = tbox.SelectionLength;
			pictureFilename = PageSetupUtil.BrowseForPictureFileName();
			if (!string.IsNullOrEmpty(pictureFilename))
			{
				tbox.SelectedText = "&G";
				start += 2;
				length = 0;
			}
			activeTextBox = tbox;
			tbox.Focus();
			tbox.SelectionStart = start;
			tbox.SelectionLength = length;
		}

		#endregion

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.tableLayoutPanelMain = new TableLayoutPanel();
			this.textBoxLeft = new TextBox();
			this.labelLeft = new Label();
			this.labelCenter = new Label();
			this.textBoxRight = new TextBox();
			this.textBoxCenter = new TextBox();
			this.labelRight = new Label();
			this.tableLayoutPanelPrint = new TableLayoutPanel();
			this.buttonPrintPreview = new Button();
			this.buttonPrint = new Button();
			this.button_InsertPicture = new Button();
			this.tableLayoutPanelMain.SuspendLayout();
			this.tableLayoutPanelPrint.SuspendLayout();
			this.SuspendLayout();
			// 
			// tableLayoutPanelMain
			// 
			this.tableLayoutPanelMain.ColumnCount = 3;
			this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
			this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 5F));
			this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
			this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 20F));
			this.tableLayoutPanelMain.Controls.Add(this.textBoxLeft, 0, 1);
			this.tableLayoutPanelMain.Controls.Add(this.labelLeft, 0, 0);
			this.tableLayoutPanelMain.Controls.Add(this.labelCenter, 0, 3);
			this.tableLayoutPanelMain.Controls.Add(this.textBoxRight, 0, 7);
			this.tableLayoutPanelMain.Controls.Add(this.textBoxCenter, 0, 4);
			this.tableLayoutPanelMain.Controls.Add(this.labelRight, 0, 6);
			this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelPrint, 2, 0);
			this.tableLayoutPanelMain.Dock = DockStyle.Fill;
			this.tableLayoutPanelMain.Location = new System.Drawing.Point(0, 0);
			this.tableLayoutPanelMain.Margin = new Padding(0);
			this.tableLayoutPanelMain.MinimumSize = new System.Drawing.Size(320, 220);
			this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
			this.tableLayoutPanelMain.Padding = new Padding(8);
			this.tableLayoutPanelMain.RowCount = 7;
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Percent, 33.33333F));
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Percent, 33.33333F));
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle(SizeType.Percent, 33.33333F));
			this.tableLayoutPanelMain.Size = new System.Drawing.Size(490, 480);
			this.tableLayoutPanelMain.TabIndex = 0;
			// 
			// textBoxLeft
			// 
			this.textBoxLeft.Dock = DockStyle.Fill;
			this.textBoxLeft.Location = new System.Drawing.Point(11, 24);
			this.textBoxLeft.Multiline = true;
			this.textBoxLeft.Name = "textBoxLeft";
			this.textBoxLeft.Size = new System.Drawing.Size(361, 132);
			this.textBoxLeft.TabIndex = 1;
			// 
			// labelLeft
			// 
			this.labelLeft.AutoSize = true;
			this.labelLeft.Location = new System.Drawing.Point(11, 8);
			this.labelLeft.Name = "labelLeft";
			this.labelLeft.Size = new System.Drawing.Size(63, 13);
			this.labelLeft.TabIndex = 0;
			this.labelLeft.Text = "&Left Header";
			// 
			// labelCenter
			// 
			this.labelCenter.AutoSize = true;
			this.labelCenter.Location = new System.Drawing.Point(11, 164);
			this.labelCenter.Name = "labelCenter";
			this.labelCenter.Size = new System.Drawing.Size(76, 13);
			this.labelCenter.TabIndex = 2;
			this.labelCenter.Text = "&Center Header";
			// 
			// textBoxRight
			// 
			this.textBoxRight.Dock = DockStyle.Fill;
			this.textBoxRight.Location = new System.Drawing.Point(11, 336);
			this.textBoxRight.Multiline = true;
			this.textBoxRight.Name = "textBoxRight";
			this.textBoxRight.Size = new System.Drawing.Size(361, 133);
			this.textBoxRight.TabIndex = 5;
			// 
			// textBoxCenter
			// 
			this.textBoxCenter.Dock = DockStyle.Fill;
			this.textBoxCenter.Location = new System.Drawing.Point(11, 180);
			this.textBoxCenter.Multiline = true;
			this.textBoxCenter.Name = "textBoxCenter";
			this.textBoxCenter.Size = new System.Drawing.Size(361, 132);
			this.textBoxCenter.TabIndex = 3;
			// 
			// labelRight
			// 
			this.labelRight.AutoSize = true;
			this.labelRight.Location = new System.Drawing.Point(11, 320);
			this.labelRight.Name = "labelRight";
			this.labelRight.Size = new System.Drawing.Size(70, 13);
			this.labelRight.TabIndex = 4;
			this.labelRight.Text = "&Right Header";
			// 
			// tableLayoutPanelPrint
			// 
			this.tableLayoutPanelPrint.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			this.tableLayoutPanelPrint.AutoSize = true;
			this.tableLayoutPanelPrint.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.tableLayoutPanelPrint.ColumnCount = 1;
			this.tableLayoutPanelPrint.ColumnStyles.Add(new ColumnStyle());
			this.tableLayoutPanelPrint.Controls.Add(this.buttonPrintPreview, 0, 2);
			this.tableLayoutPanelPrint.Controls.Add(this.buttonPrint, 0, 0);
			this.tableLayoutPanelPrint.Controls.Add(this.button_InsertPicture, 0, 4);
			this.tableLayoutPanelPrint.Location = new System.Drawing.Point(383, 11);
			this.tableLayoutPanelPrint.Name = "tableLayoutPanelPrint";
			this.tableLayoutPanelPrint.RowCount = 5;
			this.tableLayoutPanelMain.SetRowSpan(this.tableLayoutPanelPrint, 6);
			this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
			this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle(SizeType.Absolute, 5F));
			this.tableLayoutPanelPrint.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelPrint.Size = new System.Drawing.Size(96, 97);
			this.tableLayoutPanelPrint.TabIndex = 6;
			// 
			// buttonPrintPreview
			// 
			this.buttonPrintPreview.AutoSize = true;
			this.buttonPrintPreview.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.buttonPrintPreview.Location = new System.Drawing.Point(3, 37);
			this.buttonPrintPreview.MinimumSize = new System.Drawing.Size(90, 0);
			this.buttonPrintPreview.Name = "buttonPrintPreview";
			this.buttonPrintPreview.Size = new System.Drawing.Size(90, 23);
			this.buttonPrintPreview.TabIndex = 1;
			this.buttonPrintPreview.Text = "Print Previe&w";
			this.buttonPrintPreview.UseVisualStyleBackColor = true;
			this.buttonPrintPreview.Click += new EventHandler(this.PreviewButton_Click);
			// 
			// buttonPrint
			// 
			this.buttonPrint.AutoSize = true;
			this.buttonPrint.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.buttonPrint.Location = new System.Drawing.Point(3, 3);
			this.buttonPrint.MinimumSize = new System.Drawing.Size(90, 0);
			this.buttonPrint.Name = "buttonPrint";
			this.buttonPrint.Size = new System.Drawing.Size(90, 23);
			this.buttonPrint.TabIndex = 0;
			this.buttonPrint.Text = "&Print...";
			this.buttonPrint.UseVisualStyleBackColor = true;
			this.buttonPrint.Click += new EventHandler(this.PrintMenuItem_Click);
			// 
			// button_InsertPicture
			// 
			this.button_InsertPicture.AutoSize = true;
			this.button_InsertPicture.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.button_InsertPicture.Enabled = false;
			this.button_InsertPicture.Location = new System.Drawing.Point(3, 71);
			this.button_InsertPicture.MinimumSize = new System.Drawing.Size(90, 0);
			this.button_InsertPicture.Name = "buttonInsertPicture";
			this.button_InsertPicture.Size = new System.Drawing.Size(90, 23);
			this.button_InsertPicture.TabIndex = 2;
			this.button_InsertPicture.Text = "Insert Picture...";
			this.button_InsertPicture.UseVisualStyleBackColor = true;
			this.button_InsertPicture.Click += new EventHandler(this.insertPictureMenuItem_Click);
			// 
			// PanelPageSetupHeader
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.Controls.Add(this.tableLayoutPanelMain);
			this.Name = "PanelPageSetupHeader";
			this.Size = new System.Drawing.Size(490, 480);
			this.tableLayoutPanelMain.ResumeLayout(false);
			this.tableLayoutPanelMain.PerformLayout();
			this.tableLayoutPanelPrint.ResumeLayout(false);
			this.tableLayoutPanelPrint.PerformLayout();
			this.ResumeLayout(false);
		}

		#endregion
	}
}
