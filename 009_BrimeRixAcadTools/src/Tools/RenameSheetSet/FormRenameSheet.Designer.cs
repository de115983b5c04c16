namespace BrimeRix.Acad.Tools.Tools.RenameSheetSet
{
    partial class FormRenameSheet
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormRenameSheet));
            this.label1 = new System.Windows.Forms.Label();
            this.ssCombo = new System.Windows.Forms.ComboBox();
            this.repBtn = new System.Windows.Forms.Button();
            this.openBtn = new System.Windows.Forms.Button();
            this.cancelBtn = new System.Windows.Forms.Button();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.browseBtn = new System.Windows.Forms.Button();
            this.rowLblTxt = new System.Windows.Forms.TextBox();
            this.replaceBtn = new System.Windows.Forms.Button();
            this.renameLayoutChk = new System.Windows.Forms.CheckBox();
            this.searchTxt = new System.Windows.Forms.TextBox();
            this.replaceTxt = new System.Windows.Forms.TextBox();
            this.matchCaseChk = new System.Windows.Forms.CheckBox();
            this.label6 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.replaceAllChk = new System.Windows.Forms.RadioButton();
            this.replaceFirstChk = new System.Windows.Forms.RadioButton();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.customFilterTxt = new System.Windows.Forms.TextBox();
            this.titleChk = new System.Windows.Forms.CheckBox();
            this.numberChk = new System.Windows.Forms.CheckBox();
            this.groupBox3 = new System.Windows.Forms.GroupBox();
            this.btnPatternTest = new System.Windows.Forms.Button();
            this.comboPatternTest = new System.Windows.Forms.ComboBox();
            this.comboPatternTestValue = new System.Windows.Forms.ComboBox();
            this.btnDeletePattern = new System.Windows.Forms.Button();
            this.btnSavePattern = new System.Windows.Forms.Button();
            this.btnClear = new System.Windows.Forms.Button();
            this.txtPattern = new System.Windows.Forms.TextBox();
            this.comboPatterns = new System.Windows.Forms.ComboBox();
            this.label7 = new System.Windows.Forms.Label();
            this.grpSheetSet = new System.Windows.Forms.GroupBox();
            this.grpCustomProps = new System.Windows.Forms.GroupBox();
            this.lblHiddenText = new System.Windows.Forms.Label();
            this.lblHidden = new System.Windows.Forms.Label();
            this.grpActiveDrawing = new System.Windows.Forms.GroupBox();
            this.btnGetSnapshot = new System.Windows.Forms.Button();
            this.txtFind = new System.Windows.Forms.TextBox();
            this.btnFind = new System.Windows.Forms.Button();
            this.txtReplace = new System.Windows.Forms.TextBox();
            this.btnReplace = new System.Windows.Forms.Button();
            this.btnReplaceAll = new System.Windows.Forms.Button();
            this.chkSensitive = new System.Windows.Forms.CheckBox();
            this.lblLayName = new System.Windows.Forms.Label();
            this.lblTitle = new System.Windows.Forms.Label();
            this.lblName = new System.Windows.Forms.Label();
            this.cmbLayNames = new BrimeRix.Acad.Tools.Tools.RenameSheetSet.cmbLayoutNames();
            this.dgvSheets = new System.Windows.Forms.DataGridView();
            this.grpReRefDwg = new System.Windows.Forms.GroupBox();
            this.lblFrom = new System.Windows.Forms.Label();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.groupBox3.SuspendLayout();
            this.grpSheetSet.SuspendLayout();
            this.grpCustomProps.SuspendLayout();
            this.grpActiveDrawing.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvSheets)).BeginInit();
            this.SuspendLayout();
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // ssCombo
            // 
            this.ssCombo.FormattingEnabled = true;
            resources.ApplyResources(this.ssCombo, "ssCombo");
            this.ssCombo.Name = "ssCombo";
            this.ssCombo.Sorted = true;
            this.ssCombo.SelectedIndexChanged += new System.EventHandler(this.ssCombo_SelectedIndexChanged);
            // 
            // repBtn
            // 
            resources.ApplyResources(this.repBtn, "repBtn");
            this.repBtn.Name = "repBtn";
            this.repBtn.UseVisualStyleBackColor = true;
            this.repBtn.Click += new System.EventHandler(this.repBtn_Click);
            // 
            // openBtn
            // 
            resources.ApplyResources(this.openBtn, "openBtn");
            this.openBtn.Name = "openBtn";
            this.openBtn.UseVisualStyleBackColor = true;
            this.openBtn.Click += new System.EventHandler(this.openBtn_Click);
            // 
            // cancelBtn
            // 
            this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            resources.ApplyResources(this.cancelBtn, "cancelBtn");
            this.cancelBtn.Name = "cancelBtn";
            this.cancelBtn.UseVisualStyleBackColor = true;
            this.cancelBtn.Click += new System.EventHandler(this.cancelBtn_Click);
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.browseBtn);
            this.groupBox1.Controls.Add(this.rowLblTxt);
            this.groupBox1.Controls.Add(this.replaceBtn);
            this.groupBox1.Controls.Add(this.renameLayoutChk);
            this.groupBox1.Controls.Add(this.searchTxt);
            this.groupBox1.Controls.Add(this.replaceTxt);
            this.groupBox1.Controls.Add(this.matchCaseChk);
            this.groupBox1.Controls.Add(this.label6);
            this.groupBox1.Controls.Add(this.label5);
            this.groupBox1.Controls.Add(this.label4);
            this.groupBox1.Controls.Add(this.replaceAllChk);
            this.groupBox1.Controls.Add(this.replaceFirstChk);
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            // 
            // browseBtn
            // 
            resources.ApplyResources(this.browseBtn, "browseBtn");
            this.browseBtn.Name = "browseBtn";
            this.browseBtn.UseVisualStyleBackColor = true;
            this.browseBtn.Click += new System.EventHandler(this.browseBtn_Click);
            // 
            // rowLblTxt
            // 
            resources.ApplyResources(this.rowLblTxt, "rowLblTxt");
            this.rowLblTxt.Name = "rowLblTxt";
            this.rowLblTxt.ReadOnly = true;
            // 
            // replaceBtn
            // 
            resources.ApplyResources(this.replaceBtn, "replaceBtn");
            this.replaceBtn.Name = "replaceBtn";
            this.replaceBtn.UseVisualStyleBackColor = true;
            this.replaceBtn.Click += new System.EventHandler(this.replaceBtn_Click);
            // 
            // renameLayoutChk
            // 
            this.renameLayoutChk.Checked = true;
            this.renameLayoutChk.CheckState = System.Windows.Forms.CheckState.Checked;
            resources.ApplyResources(this.renameLayoutChk, "renameLayoutChk");
            this.renameLayoutChk.Name = "renameLayoutChk";
            this.renameLayoutChk.UseVisualStyleBackColor = true;
            // 
            // searchTxt
            // 
            resources.ApplyResources(this.searchTxt, "searchTxt");
            this.searchTxt.Name = "searchTxt";
            // 
            // replaceTxt
            // 
            resources.ApplyResources(this.replaceTxt, "replaceTxt");
            this.replaceTxt.Name = "replaceTxt";
            // 
            // matchCaseChk
            // 
            resources.ApplyResources(this.matchCaseChk, "matchCaseChk");
            this.matchCaseChk.Checked = true;
            this.matchCaseChk.CheckState = System.Windows.Forms.CheckState.Checked;
            this.matchCaseChk.Name = "matchCaseChk";
            this.matchCaseChk.UseVisualStyleBackColor = true;
            // 
            // label6
            // 
            this.label6.AutoEllipsis = true;
            resources.ApplyResources(this.label6, "label6");
            this.label6.Name = "label6";
            // 
            // label5
            // 
            this.label5.AutoEllipsis = true;
            resources.ApplyResources(this.label5, "label5");
            this.label5.Name = "label5";
            // 
            // label4
            // 
            this.label4.AutoEllipsis = true;
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            // 
            // replaceAllChk
            // 
            resources.ApplyResources(this.replaceAllChk, "replaceAllChk");
            this.replaceAllChk.Checked = true;
            this.replaceAllChk.Name = "replaceAllChk";
            this.replaceAllChk.TabStop = true;
            this.replaceAllChk.UseVisualStyleBackColor = true;
            // 
            // replaceFirstChk
            // 
            resources.ApplyResources(this.replaceFirstChk, "replaceFirstChk");
            this.replaceFirstChk.Name = "replaceFirstChk";
            this.replaceFirstChk.TabStop = true;
            this.replaceFirstChk.UseVisualStyleBackColor = true;
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.customFilterTxt);
            this.groupBox2.Controls.Add(this.titleChk);
            this.groupBox2.Controls.Add(this.numberChk);
            resources.ApplyResources(this.groupBox2, "groupBox2");
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.TabStop = false;
            // 
            // customFilterTxt
            // 
            resources.ApplyResources(this.customFilterTxt, "customFilterTxt");
            this.customFilterTxt.Name = "customFilterTxt";
            // 
            // titleChk
            // 
            resources.ApplyResources(this.titleChk, "titleChk");
            this.titleChk.Name = "titleChk";
            this.titleChk.UseVisualStyleBackColor = true;
            // 
            // numberChk
            // 
            resources.ApplyResources(this.numberChk, "numberChk");
            this.numberChk.Name = "numberChk";
            this.numberChk.UseVisualStyleBackColor = true;
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.btnPatternTest);
            this.groupBox3.Controls.Add(this.comboPatternTest);
            this.groupBox3.Controls.Add(this.comboPatternTestValue);
            this.groupBox3.Controls.Add(this.btnDeletePattern);
            this.groupBox3.Controls.Add(this.btnSavePattern);
            this.groupBox3.Controls.Add(this.btnClear);
            this.groupBox3.Controls.Add(this.txtPattern);
            this.groupBox3.Controls.Add(this.comboPatterns);
            this.groupBox3.Controls.Add(this.label7);
            resources.ApplyResources(this.groupBox3, "groupBox3");
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.TabStop = false;
            // 
            // btnPatternTest
            // 
            resources.ApplyResources(this.btnPatternTest, "btnPatternTest");
            this.btnPatternTest.BackgroundImage = global::BrimeRix.Acad.Tools.Properties.Resources.test_16x131;
            this.btnPatternTest.Name = "btnPatternTest";
            this.btnPatternTest.UseVisualStyleBackColor = true;
            this.btnPatternTest.Click += new System.EventHandler(this.btnPatternTest_Click);
            // 
            // comboPatternTest
            // 
            this.comboPatternTest.FormattingEnabled = true;
            resources.ApplyResources(this.comboPatternTest, "comboPatternTest");
            this.comboPatternTest.Name = "comboPatternTest";
            // 
            // comboPatternTestValue
            // 
            this.comboPatternTestValue.FormattingEnabled = true;
            resources.ApplyResources(this.comboPatternTestValue, "comboPatternTestValue");
            this.comboPatternTestValue.Name = "comboPatternTestValue";
            this.comboPatternTestValue.Sorted = true;
            // 
            // btnDeletePattern
            // 
            this.btnDeletePattern.Image = global::BrimeRix.Acad.Tools.Properties.Resources.Delete_16;
            resources.ApplyResources(this.btnDeletePattern, "btnDeletePattern");
            this.btnDeletePattern.Name = "btnDeletePattern";
            this.btnDeletePattern.UseVisualStyleBackColor = true;
            this.btnDeletePattern.Click += new System.EventHandler(this.btnDeletePattern_Click);
            // 
            // btnSavePattern
            // 
            this.btnSavePattern.Image = global::BrimeRix.Acad.Tools.Properties.Resources.Save_16;
            resources.ApplyResources(this.btnSavePattern, "btnSavePattern");
            this.btnSavePattern.Name = "btnSavePattern";
            this.btnSavePattern.UseVisualStyleBackColor = true;
            this.btnSavePattern.Click += new System.EventHandler(this.btnSavePattern_Click);
            // 
            // btnClear
            // 
            resources.ApplyResources(this.btnClear, "btnClear");
            this.btnClear.Name = "btnClear";
            this.btnClear.UseVisualStyleBackColor = true;
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // txtPattern
            // 
            resources.ApplyResources(this.txtPattern, "txtPattern");
            this.txtPattern.Name = "txtPattern";
            this.txtPattern.TextChanged += new System.EventHandler(this.txtPattern_TextChanged);
            // 
            // comboPatterns
            // 
            this.comboPatterns.FormattingEnabled = true;
            resources.ApplyResources(this.comboPatterns, "comboPatterns");
            this.comboPatterns.Name = "comboPatterns";
            this.comboPatterns.SelectedIndexChanged += new System.EventHandler(this.comboPatterns_SelectedIndexChanged);
            this.comboPatterns.TextChanged += new System.EventHandler(this.comboPatterns_TextChanged);
            // 
            // label7
            // 
            resources.ApplyResources(this.label7, "label7");
            this.label7.Name = "label7";
            // 
            // grpSheetSet
            // 
            this.grpSheetSet.Controls.Add(this.grpCustomProps);
            this.grpSheetSet.Controls.Add(this.groupBox2);
            this.grpSheetSet.Controls.Add(this.groupBox1);
            this.grpSheetSet.Controls.Add(this.groupBox3);
            this.grpSheetSet.Controls.Add(this.label1);
            this.grpSheetSet.Controls.Add(this.ssCombo);
            this.grpSheetSet.Controls.Add(this.openBtn);
            this.grpSheetSet.Controls.Add(this.repBtn);
            this.grpSheetSet.Controls.Add(this.dgvSheets);
            resources.ApplyResources(this.grpSheetSet, "grpSheetSet");
            this.grpSheetSet.Name = "grpSheetSet";
            this.grpSheetSet.TabStop = false;
            // 
            // grpCustomProps
            // 
            this.grpCustomProps.Controls.Add(this.lblHiddenText);
            this.grpCustomProps.Controls.Add(this.lblHidden);
            resources.ApplyResources(this.grpCustomProps, "grpCustomProps");
            this.grpCustomProps.Name = "grpCustomProps";
            this.grpCustomProps.TabStop = false;
            // 
            // lblHiddenText
            // 
            resources.ApplyResources(this.lblHiddenText, "lblHiddenText");
            this.lblHiddenText.Name = "lblHiddenText";
            // 
            // lblHidden
            // 
            resources.ApplyResources(this.lblHidden, "lblHidden");
            this.lblHidden.Name = "lblHidden";
            // 
            // grpActiveDrawing
            // 
            this.grpActiveDrawing.Controls.Add(this.grpReRefDwg);
            this.grpActiveDrawing.Controls.Add(this.btnGetSnapshot);
            this.grpActiveDrawing.Controls.Add(this.txtFind);
            this.grpActiveDrawing.Controls.Add(this.btnFind);
            this.grpActiveDrawing.Controls.Add(this.txtReplace);
            this.grpActiveDrawing.Controls.Add(this.btnReplace);
            this.grpActiveDrawing.Controls.Add(this.btnReplaceAll);
            this.grpActiveDrawing.Controls.Add(this.chkSensitive);
            this.grpActiveDrawing.Controls.Add(this.lblLayName);
            this.grpActiveDrawing.Controls.Add(this.lblTitle);
            this.grpActiveDrawing.Controls.Add(this.lblName);
            this.grpActiveDrawing.Controls.Add(this.cmbLayNames);
            resources.ApplyResources(this.grpActiveDrawing, "grpActiveDrawing");
            this.grpActiveDrawing.Name = "grpActiveDrawing";
            this.grpActiveDrawing.TabStop = false;
            // 
            // btnGetSnapshot
            // 
            resources.ApplyResources(this.btnGetSnapshot, "btnGetSnapshot");
            this.btnGetSnapshot.Name = "btnGetSnapshot";
            this.btnGetSnapshot.UseVisualStyleBackColor = true;
            this.btnGetSnapshot.Click += new System.EventHandler(this.btnGetSnapshot_Click);
            // 
            // txtFind
            // 
            resources.ApplyResources(this.txtFind, "txtFind");
            this.txtFind.Name = "txtFind";
            // 
            // btnFind
            // 
            resources.ApplyResources(this.btnFind, "btnFind");
            this.btnFind.Name = "btnFind";
            this.btnFind.UseVisualStyleBackColor = true;
            this.btnFind.Click += new System.EventHandler(this.btnFind_Click);
            // 
            // txtReplace
            // 
            resources.ApplyResources(this.txtReplace, "txtReplace");
            this.txtReplace.Name = "txtReplace";
            // 
            // btnReplace
            // 
            resources.ApplyResources(this.btnReplace, "btnReplace");
            this.btnReplace.Name = "btnReplace";
            this.btnReplace.UseVisualStyleBackColor = true;
            this.btnReplace.Click += new System.EventHandler(this.btnReplace_Click);
            // 
            // btnReplaceAll
            // 
            resources.ApplyResources(this.btnReplaceAll, "btnReplaceAll");
            this.btnReplaceAll.Name = "btnReplaceAll";
            this.btnReplaceAll.UseVisualStyleBackColor = true;
            this.btnReplaceAll.Click += new System.EventHandler(this.btnReplaceAll_Click);
            // 
            // chkSensitive
            // 
            resources.ApplyResources(this.chkSensitive, "chkSensitive");
            this.chkSensitive.Name = "chkSensitive";
            this.chkSensitive.UseVisualStyleBackColor = true;
            // 
            // lblLayName
            // 
            resources.ApplyResources(this.lblLayName, "lblLayName");
            this.lblLayName.Name = "lblLayName";
            // 
            // lblTitle
            // 
            resources.ApplyResources(this.lblTitle, "lblTitle");
            this.lblTitle.Name = "lblTitle";
            // 
            // lblName
            // 
            resources.ApplyResources(this.lblName, "lblName");
            this.lblName.Name = "lblName";
            // 
            // cmbLayNames
            // 
            resources.ApplyResources(this.cmbLayNames, "cmbLayNames");
            this.cmbLayNames.Name = "cmbLayNames";
            this.cmbLayNames.SelectedIndexChanged += new System.EventHandler(this.cmbLayNames_SelectedIndexChanged);
            // 
            // dgvSheets
            // 
            this.dgvSheets.AllowUserToAddRows = false;
            this.dgvSheets.AllowUserToDeleteRows = false;
            this.dgvSheets.AllowUserToResizeRows = false;
            this.dgvSheets.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvSheets.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.dgvSheets.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable;
            resources.ApplyResources(this.dgvSheets, "dgvSheets");
            this.dgvSheets.Name = "dgvSheets";
            this.dgvSheets.CellBeginEdit += new System.Windows.Forms.DataGridViewCellCancelEventHandler(this.dgvSheets_CellBeginEdit);
            this.dgvSheets.CellValueChanged += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvSheets_CellValueChanged);
            this.dgvSheets.Sorted += new System.EventHandler(this.dgvSheets_Sorted);
            // 
            // grpReRefDwg
            // 
            this.grpReRefDwg.Controls.Add(this.lblFrom);
            resources.ApplyResources(this.grpReRefDwg, "grpReRefDwg");
            this.grpReRefDwg.Name = "grpReRefDwg";
            this.grpReRefDwg.TabStop = false;
            // 
            // lblFrom
            // 
            resources.ApplyResources(this.lblFrom, "lblFrom");
            this.lblFrom.Name = "lblFrom";
            // 
            // FormRenameSheet
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelBtn;
            this.Controls.Add(this.grpActiveDrawing);
            this.Controls.Add(this.grpSheetSet);
            this.Controls.Add(this.cancelBtn);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormRenameSheet";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Shown += new System.EventHandler(this.FormRenameSheet_Shown);
            this.groupBox1.ResumeLayout(false);
            this.groupBox1.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            this.grpSheetSet.ResumeLayout(false);
            this.grpSheetSet.PerformLayout();
            this.grpCustomProps.ResumeLayout(false);
            this.grpCustomProps.PerformLayout();
            this.grpActiveDrawing.ResumeLayout(false);
            this.grpActiveDrawing.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvSheets)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.ComboBox ssCombo;
        private System.Windows.Forms.Button repBtn;
        private System.Windows.Forms.Button openBtn;
        private System.Windows.Forms.Button cancelBtn;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Button replaceBtn;
        private System.Windows.Forms.CheckBox matchCaseChk;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.RadioButton replaceAllChk;
        private System.Windows.Forms.RadioButton replaceFirstChk;
        private System.Windows.Forms.TextBox rowLblTxt;
        private System.Windows.Forms.TextBox replaceTxt;
        private System.Windows.Forms.TextBox searchTxt;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.Button browseBtn;
        private System.Windows.Forms.TextBox customFilterTxt;
        private System.Windows.Forms.CheckBox titleChk;
        private System.Windows.Forms.CheckBox numberChk;
        private System.Windows.Forms.GroupBox groupBox3;
        private System.Windows.Forms.ComboBox comboPatternTestValue;
        private System.Windows.Forms.Button btnDeletePattern;
        private System.Windows.Forms.Button btnSavePattern;
        private System.Windows.Forms.Button btnClear;
        private System.Windows.Forms.TextBox txtPattern;
        private System.Windows.Forms.ComboBox comboPatterns;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Button btnPatternTest;
        private System.Windows.Forms.ComboBox comboPatternTest;
        private System.Windows.Forms.CheckBox renameLayoutChk;
        private System.Windows.Forms.GroupBox grpSheetSet;
        private System.Windows.Forms.DataGridView dgvSheets;
        private System.Windows.Forms.CheckBox chkSensitive;
        private System.Windows.Forms.Label lblLayName;
        private System.Windows.Forms.Label lblTitle;
        private System.Windows.Forms.Label lblName;
        private cmbLayoutNames cmbLayNames;
        private System.Windows.Forms.GroupBox grpCustomProps;
        private System.Windows.Forms.Label lblHiddenText;
        private System.Windows.Forms.Label lblHidden;
        private System.Windows.Forms.GroupBox grpActiveDrawing;
        private System.Windows.Forms.Button btnGetSnapshot;
        private System.Windows.Forms.TextBox txtFind;
        private System.Windows.Forms.Button btnFind;
        private System.Windows.Forms.TextBox txtReplace;
        private System.Windows.Forms.Button btnReplace;
        private System.Windows.Forms.Button btnReplaceAll;
        private System.Windows.Forms.GroupBox grpReRefDwg;
        private System.Windows.Forms.Label lblFrom;
    }
}
