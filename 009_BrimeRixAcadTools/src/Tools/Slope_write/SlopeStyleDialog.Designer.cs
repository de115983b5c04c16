using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Resources;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Internal;
using Mitero.Translations;
using BrimeRix.ACADLib;
using DialogResult = System.Windows.Forms.DialogResult;
using MessageBox = System.Windows.Forms.MessageBox;

namespace BrimeRix.Acad.Tools.Tools.Slope_write
{
    public class SlopeStyleDialog : Form
    {
        /// <summary>
        /// Is this slope label 3d?
        /// </summary>
        public bool is3D;



        
        private TextBox textBox1;
        private TextBox textBox2;
        private RadioButton radioSlope;
        private RadioButton radioGrade;
        private GroupBox Slope_Grade_Box;
        private Button OKbutton;
        private Button Close_button;
        private TextBox previewTitle;
        private ComboBox dboxDecimals;
        private TextBox Suffix_textBox;
        private TextBox Prefix_textBox;
        private TextBox textBox3;
        private TextBox textBox4;

        /// <summary>
        /// AutoCAD document.
        /// </summary>
        private readonly Autodesk.AutoCAD.ApplicationServices.Document acDoc =
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
        /// <summary>
        /// AutoCAD editor.
        /// </summary>
        private readonly Editor acDocEd =
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
        /// <summary>
        /// AutoCAD database.
        /// </summary>
        private readonly Database acDatab =
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;


        public System.Collections.Generic.List<ObjectId> SelectedCurves = new System.Collections.Generic.List<ObjectId>();

        private TextBox txt_FontHeight;


        private GroupBox groupBox1;
        private RadioButton radioBtn3D;
        private RadioButton radioBtn2D;
        private WriteSlopeTools WST = new WriteSlopeTools();
        private System.ComponentModel.IContainer components;

        double previewValue1 = 1.1234567891;
        double previewValue2 = 0.00000000081f;
        private ColorDialog colorDialog1;
        private ColorDialog colorDialog2;
        private TextBox textBox6;
        private TextBox textBox7;
        
        MySettingsSlopeWrite _mySettings = new MySettingsSlopeWrite("BrimeRixLabelSlopeSettings");
        double textOffset;
        double textHeight;
        private GroupBox grpPreview;
        private Label lblPositiveValuePreview;
        private Label lblNegativeValuePreview;
        private MaskedTextBox mskTextOffset;
        private MaskedTextBox mskTextHeight;
        private CheckBox chkNewLayer;
        private Panel pnlPreviewText;
        private Button btnPreview;
        private Autodesk.AutoCAD.Internal.TrueColorPicker colorComboBoxPos = null;
        private Autodesk.AutoCAD.Internal.TrueColorPicker colorComboBoxNeg = null;
        private Button btnColorPos;
        private Button btnColorNeg;
        private Autodesk.AutoCAD.Colors.Color posTextColor = new Autodesk.AutoCAD.Colors.Color();
        private Autodesk.AutoCAD.Colors.Color negTextColor = new Autodesk.AutoCAD.Colors.Color();

        public SlopeStyleDialog(System.Collections.Generic.List<ObjectId> list)
        {
            InitializeComponent();
            this.Translate(true);
            if (list.Count != 0)
            {
                SelectedCurves = list;
            }
        }

        private void SlopeStyleDialog_Load(object sender, System.EventArgs e)
        {
            this.dboxDecimals.SelectedIndex = _mySettings.Settings.ResultPrecision;
            this.mskTextOffset.Text = _mySettings.Settings.TextOffset.ToString();
            this.mskTextHeight.Text = _mySettings.Settings.TextHeight.ToString();
            this.Prefix_textBox.Text = _mySettings.Settings.Prefix;
            this.Suffix_textBox.Text = _mySettings.Settings.Suffix;
          
            posTextColor = WST.GetPositiveLabelColorFromSettings();
            negTextColor = WST.GetNegativeLabelColorFromSettings();

            this.radioGrade.Checked = _mySettings.Settings.Grade;
            this.radioSlope.Checked = !_mySettings.Settings.Grade;
            this.chkNewLayer.Checked = _mySettings.Settings.CreateNewLayer;

            pnlPreviewText.BackColor = System.Drawing.Color.Black;

            if (!is3D)
            {
                this.radioBtn3D.Enabled = false;
                this.radioBtn2D.Checked = true;
            }
            else
            {
                this.radioBtn3D.Checked = _mySettings.Settings.slope3D;
                this.radioBtn2D.Checked = !_mySettings.Settings.slope3D;
            }

            AddColorComboBoxes();
            colorComboBoxPos.SetCurrentByColor(posTextColor);
            colorComboBoxNeg.SetCurrentByColor(negTextColor);
            colorComboBoxPos.SelectionChanged += cmbColorPositive_Click;
            colorComboBoxNeg.SelectionChanged += cmbColorNegative_Click;
        }

        private void AddColorComboBoxes()
        {
            this.colorComboBoxPos = new TrueColorPicker();
            this.colorComboBoxPos.Location = new System.Drawing.Point(12, 147);
            this.colorComboBoxPos.Size = new System.Drawing.Size(110, 23);
            this.colorComboBoxPos.TabIndex = 50;
            this.colorComboBoxPos.BackColor = System.Drawing.Color.White;
            this.colorComboBoxPos.ForeColor = System.Drawing.Color.Black;
            this.colorComboBoxPos.Name = "cmbColorBoxPos";
            this.Controls.Add(colorComboBoxPos);

            this.colorComboBoxNeg = new TrueColorPicker();
            this.colorComboBoxNeg.Location = new System.Drawing.Point(12, 186);
            this.colorComboBoxNeg.Size = new System.Drawing.Size(110, 23);
            this.colorComboBoxNeg.TabIndex = 51;
            this.colorComboBoxNeg.BackColor = System.Drawing.Color.White;
            this.colorComboBoxNeg.ForeColor = System.Drawing.Color.Black;
            this.colorComboBoxNeg.Name = "cmbColorBoxNeg";
            this.Controls.Add(colorComboBoxNeg);
        }

        private void OKbutton_Click(object sender, System.EventArgs e)
        {
            if (ValidateAndSaveSettings())
            {
                this.DialogResult = DialogResult.OK;
                this.Close();
            }
        }

        private bool ValidateAndSaveSettings()
        {
            string error = "Please enter valid input for: ";
            var general = string.Empty;
            if (ValidateInput(ref general))
            {
                _mySettings.Settings.TextOffset = textOffset;
                _mySettings.Settings.TextHeight = textHeight;
                _mySettings.Settings.Prefix = this.Prefix_textBox.Text;
                _mySettings.Settings.Suffix = this.Suffix_textBox.Text;
              
                _mySettings.Settings.Grade = this.radioGrade.Checked;
                _mySettings.Settings.ResultPrecision = this.dboxDecimals.SelectedIndex;

                _mySettings.Settings.ColorIntPositive = this.posTextColor.ColorIndex;
                _mySettings.Settings.ColorIntNegative = this.negTextColor.ColorIndex;

                _mySettings.Settings.slope3D = this.radioBtn3D.Checked;
                _mySettings.Settings.CreateNewLayer = this.chkNewLayer.Checked;

                _mySettings.SaveSettings();
                return true;
            }
            else
            {
                error += general;
                System.Windows.Forms.MessageBox.Show(error, "Notice".Translate(), System.Windows.Forms.MessageBoxButtons.OK,MessageBoxIcon.Warning);
              
            }

            return false;
        }

        private bool ValidateInput(ref string error)
        {
            bool validation = true;
            if (!double.TryParse(this.mskTextOffset.Text, out textOffset))
            {
                error = "Text Offset".Translate();
                validation = false;
            }

            if (!double.TryParse(this.mskTextHeight.Text, out textHeight))
            {
                if (!validation)
                {
                    error += " " + "and".Translate() + " ";
                }

                error += "Text Height".Translate();
                validation = false;
            }
            else
            {
                if (textHeight <= 0)
                {
                    if (!validation)
                    {
                        error += " " + "and".Translate() + " ";
                    }
                    error += "Text Height. Can't be 0.".Translate();
                    validation = false;
                }
            }

            return validation;
        }


        private void Close_button_Click(object sender, System.EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void RadioButton_CheckedChanged(object sender, System.EventArgs e)
        {
            RefreshPreview();
        }

        private void RadioGrade_CheckedChanged()
        {
            string preview = System.Math.Round(0.00000000100 / previewValue2, int.Parse(this.dboxDecimals.Text)).ToString();

            this.lblPositiveValuePreview.Text = this.Prefix_textBox.Text   + preview + "" + "%" + this.Suffix_textBox.Text;
            this.lblNegativeValuePreview.Text = this.Prefix_textBox.Text   + "-" + preview + "" + "%" + this.Suffix_textBox.Text;

            var size = SetFontSize(this.lblPositiveValuePreview.Text.Count());
            var newFont = new Font(lblPositiveValuePreview.Font.FontFamily, size);

            //change the preview sizes
            lblPositiveValuePreview.Font = newFont;
            lblNegativeValuePreview.Font = newFont;

            lblPositiveValuePreview.ForeColor = posTextColor.ColorValue;
            lblNegativeValuePreview.ForeColor = negTextColor.ColorValue;
            grpPreview.Refresh();
        }

        

        private float SetFontSize(int v)
        {
            float size = 0;
            size = (float)System.Math.Round(250.0 / v, 0);
            if (size > 16)
                size = 16;
            else if (size < 0)
                size = 1;
            return size;
        }

        private void RadioSlope_CheckedChanged()
        {
            string preview = System.Math.Round(previewValue1, int.Parse(this.dboxDecimals.Text)).ToString();

            this.lblPositiveValuePreview.Text = this.Prefix_textBox.Text + "1:" + preview + this.Suffix_textBox.Text;
            this.lblNegativeValuePreview.Text = this.Prefix_textBox.Text + "1: -" + preview + this.Suffix_textBox.Text;

            var size = SetFontSize(lblPositiveValuePreview.Text.Count());
            var newFont = new Font(lblPositiveValuePreview.Font.FontFamily, size);

            //change the preview sizes
            lblPositiveValuePreview.Font = newFont;
            lblNegativeValuePreview.Font = newFont;

            lblPositiveValuePreview.ForeColor = posTextColor.ColorValue;
            lblNegativeValuePreview.ForeColor = negTextColor.ColorValue;
            grpPreview.Refresh();
        }

        private void DboxDecimals_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            RefreshPreview();
        }

        private void RefreshPreview()
        {
            if (this.radioGrade.Checked)
                RadioGrade_CheckedChanged();
            if (this.radioSlope.Checked)
                RadioSlope_CheckedChanged();

        }

        private void Prefix_textBox_TextChanged(object sender, System.EventArgs e)
        {
            RefreshPreview();
        }

        private void Suffix_textBox_TextChanged(object sender, System.EventArgs e)
        {
            RefreshPreview();
        }


        private void cmbColorPositive_Click(object sender, System.EventArgs e)
        {
            this.posTextColor = colorComboBoxPos.GetCurrentItemColor();
            RefreshPreview();
        }

        private void cmbColorNegative_Click(object sender, System.EventArgs e)
        {
            this.negTextColor = colorComboBoxNeg.GetCurrentItemColor();
            RefreshPreview();
        }

        private void btnPreview_Click(object sender, System.EventArgs e)
        {
            var pso = new PromptStringOptions(
                      "Press ENTER to keep labels, press ESC to return to settings".Translate());
            if (!ValidateAndSaveSettings())
            {
                return;
            }

            WST.ProcessSelection();
            this.Opacity = 0.50;
            if (acDocEd.GetString(pso).Status == PromptStatus.OK)
            {
                this.DialogResult = DialogResult.Retry;
                this.Close();
                return;
            }

            WST.RemoveLastTextFromDrawing();
            acDocEd.Regen();
            this.Opacity = 1;
        }

        private void SlopeStyleDialog_Shown(object sender, System.EventArgs e)
        {
            if (!MiteroNetUtils.IsOnScreen(this))
                this.Location = new Point(100, 100);
        }

        private void btnColorPos_Click(object sender, System.EventArgs e)
        {
            var color = new Autodesk.AutoCAD.Windows.ColorDialog();
            if (color.ShowDialog() == DialogResult.OK)
            {
                this.posTextColor = color.Color;
                RefreshPreview();
            }
        }

        private void btnColorNeg_Click(object sender, System.EventArgs e)
        {
            var color = new Autodesk.AutoCAD.Windows.ColorDialog();
            if (color.ShowDialog() == DialogResult.OK)
            {
                this.negTextColor = color.Color;
                RefreshPreview();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SlopeStyleDialog));
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.textBox2 = new System.Windows.Forms.TextBox();
            this.radioSlope = new System.Windows.Forms.RadioButton();
            this.radioGrade = new System.Windows.Forms.RadioButton();
            this.Slope_Grade_Box = new System.Windows.Forms.GroupBox();
            this.OKbutton = new System.Windows.Forms.Button();
            this.Close_button = new System.Windows.Forms.Button();
            this.previewTitle = new System.Windows.Forms.TextBox();
            this.dboxDecimals = new System.Windows.Forms.ComboBox();
            this.Suffix_textBox = new System.Windows.Forms.TextBox();
            this.Prefix_textBox = new System.Windows.Forms.TextBox();
            this.textBox3 = new System.Windows.Forms.TextBox();
            this.textBox4 = new System.Windows.Forms.TextBox();
            this.txt_FontHeight = new System.Windows.Forms.TextBox();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.radioBtn3D = new System.Windows.Forms.RadioButton();
            this.radioBtn2D = new System.Windows.Forms.RadioButton();
            this.colorDialog1 = new System.Windows.Forms.ColorDialog();
            this.colorDialog2 = new System.Windows.Forms.ColorDialog();
            this.textBox6 = new System.Windows.Forms.TextBox();
            this.textBox7 = new System.Windows.Forms.TextBox();
            this.grpPreview = new System.Windows.Forms.GroupBox();
            this.pnlPreviewText = new System.Windows.Forms.Panel();
            this.lblNegativeValuePreview = new System.Windows.Forms.Label();
            this.lblPositiveValuePreview = new System.Windows.Forms.Label();
            this.mskTextOffset = new System.Windows.Forms.MaskedTextBox();
            this.mskTextHeight = new System.Windows.Forms.MaskedTextBox();
            this.chkNewLayer = new System.Windows.Forms.CheckBox();
            this.btnPreview = new System.Windows.Forms.Button();
            this.btnColorPos = new System.Windows.Forms.Button();
            this.btnColorNeg = new System.Windows.Forms.Button();
            this.Slope_Grade_Box.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.grpPreview.SuspendLayout();
            this.pnlPreviewText.SuspendLayout();
            this.SuspendLayout();
            // 
            // textBox1
            // 
            this.textBox1.BackColor = System.Drawing.SystemColors.Menu;
            this.textBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox1.Location = new System.Drawing.Point(12, 14);
            this.textBox1.Name = "textBox1";
            this.textBox1.ReadOnly = true;
            this.textBox1.Size = new System.Drawing.Size(28, 13);
            this.textBox1.TabIndex = 10;
            this.textBox1.TabStop = false;
            this.textBox1.Text = "Prefix:";
            // 
            // textBox2
            // 
            this.textBox2.BackColor = System.Drawing.SystemColors.Menu;
            this.textBox2.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox2.Location = new System.Drawing.Point(12, 40);
            this.textBox2.Name = "textBox2";
            this.textBox2.ReadOnly = true;
            this.textBox2.Size = new System.Drawing.Size(28, 13);
            this.textBox2.TabIndex = 11;
            this.textBox2.TabStop = false;
            this.textBox2.Text = "Suffix:";
            // 
            // radioSlope
            // 
            this.radioSlope.AutoSize = true;
            this.radioSlope.Location = new System.Drawing.Point(13, 19);
            this.radioSlope.Name = "radioSlope";
            this.radioSlope.Size = new System.Drawing.Size(52, 17);
            this.radioSlope.TabIndex = 1;
            this.radioSlope.TabStop = true;
            this.radioSlope.Text = "Slope";
            this.radioSlope.UseVisualStyleBackColor = true;
            this.radioSlope.CheckedChanged += new System.EventHandler(this.RadioButton_CheckedChanged);
            // 
            // radioGrade
            // 
            this.radioGrade.AutoSize = true;
            this.radioGrade.Location = new System.Drawing.Point(82, 19);
            this.radioGrade.Name = "radioGrade";
            this.radioGrade.Size = new System.Drawing.Size(54, 17);
            this.radioGrade.TabIndex = 2;
            this.radioGrade.TabStop = true;
            this.radioGrade.Text = "Grade";
            this.radioGrade.UseVisualStyleBackColor = true;
            this.radioGrade.CheckedChanged += new System.EventHandler(this.RadioButton_CheckedChanged);
            // 
            // Slope_Grade_Box
            // 
            this.Slope_Grade_Box.Controls.Add(this.radioGrade);
            this.Slope_Grade_Box.Controls.Add(this.radioSlope);
            this.Slope_Grade_Box.Location = new System.Drawing.Point(381, 6);
            this.Slope_Grade_Box.Name = "Slope_Grade_Box";
            this.Slope_Grade_Box.Size = new System.Drawing.Size(156, 51);
            this.Slope_Grade_Box.TabIndex = 6;
            this.Slope_Grade_Box.TabStop = false;
            this.Slope_Grade_Box.Text = "Output format";
            // 
            // OKbutton
            // 
            this.OKbutton.Anchor = ((AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Right));
            this.OKbutton.Location = new System.Drawing.Point(382, 236);
            this.OKbutton.Name = "OKbutton";
            this.OKbutton.Size = new System.Drawing.Size(75, 23);
            this.OKbutton.TabIndex = 8;
            this.OKbutton.Text = "OK";
            this.OKbutton.UseVisualStyleBackColor = true;
            this.OKbutton.Click += new System.EventHandler(this.OKbutton_Click);
            // 
            // Close_button
            // 
            this.Close_button.Anchor = ((AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Right));
            this.Close_button.Location = new System.Drawing.Point(463, 236);
            this.Close_button.Name = "Close_button";
            this.Close_button.Size = new System.Drawing.Size(75, 23);
            this.Close_button.TabIndex = 9;
            this.Close_button.Text = "Cancel";
            this.Close_button.UseVisualStyleBackColor = true;
            this.Close_button.Click += new System.EventHandler(this.Close_button_Click);
            // 
            // previewTitle
            // 
            this.previewTitle.BackColor = System.Drawing.SystemColors.Menu;
            this.previewTitle.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.previewTitle.Location = new System.Drawing.Point(12, 125);
            this.previewTitle.Name = "previewTitle";
            this.previewTitle.Size = new System.Drawing.Size(45, 13);
            this.previewTitle.TabIndex = 10;
            this.previewTitle.TabStop = false;
            this.previewTitle.Text = "Color";
            // 
            // dboxDecimals
            // 
            this.dboxDecimals.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.dboxDecimals.FormattingEnabled = true;
            this.dboxDecimals.Items.AddRange(new object[] {
                                                              "0",
                                                              "1",
                                                              "2",
                                                              "3",
                                                              "4",
                                                              "5",
                                                              "6",
                                                              "7",
                                                              "8",
                                                              "9",
                                                              "10"});
            this.dboxDecimals.Location = new System.Drawing.Point(63, 63);
            this.dboxDecimals.Name = "dboxDecimals";
            this.dboxDecimals.Size = new System.Drawing.Size(134, 21);
            this.dboxDecimals.TabIndex = 3;
            this.dboxDecimals.SelectedIndexChanged += new System.EventHandler(this.DboxDecimals_SelectedIndexChanged);
            // 
            // Suffix_textBox
            // 
            this.Suffix_textBox.Location = new System.Drawing.Point(63, 37);
            this.Suffix_textBox.Name = "Suffix_textBox";
            this.Suffix_textBox.Size = new System.Drawing.Size(134, 20);
            this.Suffix_textBox.TabIndex = 5;
            this.Suffix_textBox.TextChanged += new System.EventHandler(this.Suffix_textBox_TextChanged);
            // 
            // Prefix_textBox
            // 
            this.Prefix_textBox.Location = new System.Drawing.Point(63, 12);
            this.Prefix_textBox.Name = "Prefix_textBox";
            this.Prefix_textBox.Size = new System.Drawing.Size(134, 20);
            this.Prefix_textBox.TabIndex = 4;
            this.Prefix_textBox.TextChanged += new System.EventHandler(this.Prefix_textBox_TextChanged);
            // 
            // textBox3
            // 
            this.textBox3.BackColor = System.Drawing.SystemColors.Menu;
            this.textBox3.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox3.Location = new System.Drawing.Point(12, 67);
            this.textBox3.Name = "textBox3";
            this.textBox3.Size = new System.Drawing.Size(45, 13);
            this.textBox3.TabIndex = 15;
            this.textBox3.TabStop = false;
            this.textBox3.Text = "Precision:";
            // 
            // textBox4
            // 
            this.textBox4.BackColor = System.Drawing.SystemColors.Menu;
            this.textBox4.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox4.Location = new System.Drawing.Point(207, 14);
            this.textBox4.Name = "textBox4";
            this.textBox4.Size = new System.Drawing.Size(82, 13);
            this.textBox4.TabIndex = 17;
            this.textBox4.TabStop = false;
            this.textBox4.Text = "Text offset:";
            // 
            // txt_FontHeight
            // 
            this.txt_FontHeight.BackColor = System.Drawing.SystemColors.Menu;
            this.txt_FontHeight.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txt_FontHeight.Location = new System.Drawing.Point(207, 40);
            this.txt_FontHeight.Name = "txt_FontHeight";
            this.txt_FontHeight.Size = new System.Drawing.Size(82, 13);
            this.txt_FontHeight.TabIndex = 19;
            this.txt_FontHeight.TabStop = false;
            this.txt_FontHeight.Text = "Text height:";
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.radioBtn3D);
            this.groupBox1.Controls.Add(this.radioBtn2D);
            this.groupBox1.Location = new System.Drawing.Point(382, 65);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(155, 51);
            this.groupBox1.TabIndex = 7;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "Draw style";
            // 
            // radioBtn3D
            // 
            this.radioBtn3D.AutoSize = true;
            this.radioBtn3D.Location = new System.Drawing.Point(81, 19);
            this.radioBtn3D.Name = "radioBtn3D";
            this.radioBtn3D.Size = new System.Drawing.Size(39, 17);
            this.radioBtn3D.TabIndex = 2;
            this.radioBtn3D.TabStop = true;
            this.radioBtn3D.Text = "3D";
            this.radioBtn3D.UseVisualStyleBackColor = true;
            // 
            // radioBtn2D
            // 
            this.radioBtn2D.AutoSize = true;
            this.radioBtn2D.Location = new System.Drawing.Point(13, 19);
            this.radioBtn2D.Name = "radioBtn2D";
            this.radioBtn2D.Size = new System.Drawing.Size(39, 17);
            this.radioBtn2D.TabIndex = 1;
            this.radioBtn2D.TabStop = true;
            this.radioBtn2D.Text = "2D";
            this.radioBtn2D.UseVisualStyleBackColor = true;
            // 
            // textBox6
            // 
            this.textBox6.BackColor = System.Drawing.SystemColors.Menu;
            this.textBox6.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox6.Location = new System.Drawing.Point(6, 25);
            this.textBox6.Name = "textBox6";
            this.textBox6.Size = new System.Drawing.Size(80, 13);
            this.textBox6.TabIndex = 23;
            this.textBox6.TabStop = false;
            this.textBox6.Text = "Positive values";
            // 
            // textBox7
            // 
            this.textBox7.BackColor = System.Drawing.SystemColors.Menu;
            this.textBox7.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBox7.Location = new System.Drawing.Point(6, 64);
            this.textBox7.Name = "textBox7";
            this.textBox7.Size = new System.Drawing.Size(80, 13);
            this.textBox7.TabIndex = 24;
            this.textBox7.TabStop = false;
            this.textBox7.Text = "Negative values";
            // 
            // grpPreview
            // 
            this.grpPreview.BackColor = System.Drawing.SystemColors.Control;
            this.grpPreview.Controls.Add(this.pnlPreviewText);
            this.grpPreview.Controls.Add(this.textBox7);
            this.grpPreview.Controls.Add(this.textBox6);
            this.grpPreview.Location = new System.Drawing.Point(138, 122);
            this.grpPreview.Name = "grpPreview";
            this.grpPreview.Size = new System.Drawing.Size(399, 99);
            this.grpPreview.TabIndex = 25;
            this.grpPreview.TabStop = false;
            this.grpPreview.Text = "Sample";
            // 
            // pnlPreviewText
            // 
            this.pnlPreviewText.Controls.Add(this.lblNegativeValuePreview);
            this.pnlPreviewText.Controls.Add(this.lblPositiveValuePreview);
            this.pnlPreviewText.Location = new System.Drawing.Point(119, 6);
            this.pnlPreviewText.Name = "pnlPreviewText";
            this.pnlPreviewText.Size = new System.Drawing.Size(280, 91);
            this.pnlPreviewText.TabIndex = 28;
            // 
            // lblNegativeValuePreview
            // 
            this.lblNegativeValuePreview.AutoSize = true;
            this.lblNegativeValuePreview.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            this.lblNegativeValuePreview.Location = new System.Drawing.Point(19, 56);
            this.lblNegativeValuePreview.MaximumSize = new System.Drawing.Size(250, 25);
            this.lblNegativeValuePreview.Name = "lblNegativeValuePreview";
            this.lblNegativeValuePreview.Size = new System.Drawing.Size(35, 17);
            this.lblNegativeValuePreview.TabIndex = 26;
            this.lblNegativeValuePreview.Text = "neg";
            this.lblNegativeValuePreview.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // lblPositiveValuePreview
            // 
            this.lblPositiveValuePreview.AutoSize = true;
            this.lblPositiveValuePreview.Font = new System.Drawing.Font("Microsoft Sans Serif", 10F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            this.lblPositiveValuePreview.Location = new System.Drawing.Point(19, 17);
            this.lblPositiveValuePreview.MaximumSize = new System.Drawing.Size(250, 25);
            this.lblPositiveValuePreview.Name = "lblPositiveValuePreview";
            this.lblPositiveValuePreview.Size = new System.Drawing.Size(34, 17);
            this.lblPositiveValuePreview.TabIndex = 25;
            this.lblPositiveValuePreview.Text = "pos";
            this.lblPositiveValuePreview.TextAlign = ContentAlignment.MiddleLeft;
            // 
            // mskTextOffset
            // 
            this.mskTextOffset.Culture = new System.Globalization.CultureInfo("");
            this.mskTextOffset.Location = new System.Drawing.Point(295, 11);
            this.mskTextOffset.Name = "mskTextOffset";
            this.mskTextOffset.PromptChar = ' ';
            this.mskTextOffset.Size = new System.Drawing.Size(47, 20);
            this.mskTextOffset.TabIndex = 26;
            // 
            // mskTextHeight
            // 
            this.mskTextHeight.Culture = new System.Globalization.CultureInfo("");
            this.mskTextHeight.Location = new System.Drawing.Point(295, 37);
            this.mskTextHeight.Name = "mskTextHeight";
            this.mskTextHeight.PromptChar = ' ';
            this.mskTextHeight.Size = new System.Drawing.Size(47, 20);
            this.mskTextHeight.TabIndex = 27;
            // 
            // chkNewLayer
            // 
            this.chkNewLayer.AutoSize = true;
            this.chkNewLayer.Location = new System.Drawing.Point(238, 65);
            this.chkNewLayer.Name = "chkNewLayer";
            this.chkNewLayer.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.chkNewLayer.Size = new System.Drawing.Size(77, 17);
            this.chkNewLayer.TabIndex = 28;
            this.chkNewLayer.Text = "New Layer";
            this.chkNewLayer.UseVisualStyleBackColor = true;
            this.chkNewLayer.Visible = false;
            // 
            // btnPreview
            // 
            this.btnPreview.Anchor = ((AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Left));
            this.btnPreview.Location = new System.Drawing.Point(12, 236);
            this.btnPreview.Name = "btnPreview";
            this.btnPreview.Size = new System.Drawing.Size(75, 23);
            this.btnPreview.TabIndex = 29;
            this.btnPreview.Text = "Preview";
            this.btnPreview.UseVisualStyleBackColor = true;
            this.btnPreview.Click += new System.EventHandler(this.btnPreview_Click);
            // 
            // btnColorPos
            // 
            this.btnColorPos.Anchor = ((AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Left));
            this.btnColorPos.Location = new System.Drawing.Point(12, 145);
            this.btnColorPos.Name = "btnColorPos";
            this.btnColorPos.Size = new System.Drawing.Size(75, 23);
            this.btnColorPos.TabIndex = 30;
            this.btnColorPos.Text = "Pick color";
            this.btnColorPos.UseVisualStyleBackColor = true;
            this.btnColorPos.Visible = false;
            this.btnColorPos.Click += new System.EventHandler(this.btnColorPos_Click);
            // 
            // btnColorNeg
            // 
            this.btnColorNeg.Anchor = ((AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Left));
            this.btnColorNeg.Location = new System.Drawing.Point(12, 181);
            this.btnColorNeg.Name = "btnColorNeg";
            this.btnColorNeg.Size = new System.Drawing.Size(75, 23);
            this.btnColorNeg.TabIndex = 31;
            this.btnColorNeg.Text = "Pick color";
            this.btnColorNeg.UseVisualStyleBackColor = true;
            this.btnColorNeg.Visible = false;
            this.btnColorNeg.Click += new System.EventHandler(this.btnColorNeg_Click);
            // 
            // SlopeStyleDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(549, 271);
            this.Controls.Add(this.btnColorNeg);
            this.Controls.Add(this.btnColorPos);
            this.Controls.Add(this.btnPreview);
            this.Controls.Add(this.chkNewLayer);
            this.Controls.Add(this.mskTextHeight);
            this.Controls.Add(this.mskTextOffset);
            this.Controls.Add(this.previewTitle);
            this.Controls.Add(this.grpPreview);
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.txt_FontHeight);
            this.Controls.Add(this.textBox4);
            this.Controls.Add(this.textBox3);
            this.Controls.Add(this.Prefix_textBox);
            this.Controls.Add(this.Suffix_textBox);
            this.Controls.Add(this.dboxDecimals);
            this.Controls.Add(this.Close_button);
            this.Controls.Add(this.OKbutton);
            this.Controls.Add(this.Slope_Grade_Box);
            this.Controls.Add(this.textBox2);
            this.Controls.Add(this.textBox1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SlopeStyleDialog";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Label Slope";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.SlopeStyleDialog_Load);
            this.Shown += new System.EventHandler(this.SlopeStyleDialog_Shown);
            this.Slope_Grade_Box.ResumeLayout(false);
            this.Slope_Grade_Box.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.grpPreview.ResumeLayout(false);
            this.grpPreview.PerformLayout();
            this.pnlPreviewText.ResumeLayout(false);
            this.pnlPreviewText.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
