namespace BrimeRix.Acad.Tools.Tools.LayoutFromPolyline
{
    partial class NorthArrowSettingsDialog
    {
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.GroupBox groupBoxNorthArrow;
        private System.Windows.Forms.CheckBox checkBoxDrawArrow;
        private System.Windows.Forms.Label labelFilePath;
        private System.Windows.Forms.TextBox textBoxFilePath;
        private System.Windows.Forms.Button buttonBrowse;
        private System.Windows.Forms.Label labelInsertionPoint;
        private System.Windows.Forms.ComboBox comboBoxInsertionPoint;
        private System.Windows.Forms.Label labelOffsetX;
        private System.Windows.Forms.TextBox textBoxOffsetX;
        private System.Windows.Forms.Label labelOffsetY;
        private System.Windows.Forms.TextBox textBoxOffsetY;
        private System.Windows.Forms.Button buttonOK;
        private System.Windows.Forms.Button buttonCancel;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.TextBox textBoxLayoutName;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox textBoxScale;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">True if managed resources should be disposed; otherwise, false.</param>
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
            groupBoxNorthArrow = new System.Windows.Forms.GroupBox();
            checkBoxDrawArrow = new System.Windows.Forms.CheckBox();
            labelFilePath = new System.Windows.Forms.Label();
            textBoxFilePath = new System.Windows.Forms.TextBox();
            buttonBrowse = new System.Windows.Forms.Button();
            labelInsertionPoint = new System.Windows.Forms.Label();
            comboBoxInsertionPoint = new System.Windows.Forms.ComboBox();
            labelOffsetX = new System.Windows.Forms.Label();
            textBoxOffsetX = new System.Windows.Forms.TextBox();
            labelOffsetY = new System.Windows.Forms.Label();
            textBoxOffsetY = new System.Windows.Forms.TextBox();
            buttonOK = new System.Windows.Forms.Button();
            buttonCancel = new System.Windows.Forms.Button();
            groupBox1 = new System.Windows.Forms.GroupBox();
            textBoxLayoutName = new System.Windows.Forms.TextBox();
            label1 = new System.Windows.Forms.Label();
            label2 = new System.Windows.Forms.Label();
            textBoxScale = new System.Windows.Forms.TextBox();
            groupBoxNorthArrow.SuspendLayout();
            groupBox1.SuspendLayout();
            SuspendLayout();
            // 
            // groupBoxNorthArrow
            // 
            groupBoxNorthArrow.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            groupBoxNorthArrow.Controls.Add(label2);
            groupBoxNorthArrow.Controls.Add(textBoxScale);
            groupBoxNorthArrow.Controls.Add(checkBoxDrawArrow);
            groupBoxNorthArrow.Controls.Add(labelFilePath);
            groupBoxNorthArrow.Controls.Add(textBoxFilePath);
            groupBoxNorthArrow.Controls.Add(buttonBrowse);
            groupBoxNorthArrow.Controls.Add(labelInsertionPoint);
            groupBoxNorthArrow.Controls.Add(comboBoxInsertionPoint);
            groupBoxNorthArrow.Controls.Add(labelOffsetX);
            groupBoxNorthArrow.Controls.Add(textBoxOffsetX);
            groupBoxNorthArrow.Controls.Add(labelOffsetY);
            groupBoxNorthArrow.Controls.Add(textBoxOffsetY);
            groupBoxNorthArrow.Location = new System.Drawing.Point(12, 12);
            groupBoxNorthArrow.Name = "groupBoxNorthArrow";
            groupBoxNorthArrow.Padding = new System.Windows.Forms.Padding(10);
            groupBoxNorthArrow.Size = new System.Drawing.Size(460, 213);
            groupBoxNorthArrow.TabIndex = 0;
            groupBoxNorthArrow.TabStop = false;
            groupBoxNorthArrow.Text = "North Arrow Settings";
            // 
            // checkBoxDrawArrow
            // 
            checkBoxDrawArrow.AutoSize = true;
            checkBoxDrawArrow.Location = new System.Drawing.Point(20, 30);
            checkBoxDrawArrow.Name = "checkBoxDrawArrow";
            checkBoxDrawArrow.Size = new System.Drawing.Size(110, 17);
            checkBoxDrawArrow.TabIndex = 0;
            checkBoxDrawArrow.Text = "Draw North Arrow";
            checkBoxDrawArrow.UseVisualStyleBackColor = true;
            // 
            // labelFilePath
            // 
            labelFilePath.AutoSize = true;
            labelFilePath.Location = new System.Drawing.Point(20, 60);
            labelFilePath.Name = "labelFilePath";
            labelFilePath.Size = new System.Drawing.Size(81, 13);
            labelFilePath.TabIndex = 1;
            labelFilePath.Text = "Block File Path:";
            // 
            // textBoxFilePath
            // 
            textBoxFilePath.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right;
            textBoxFilePath.Location = new System.Drawing.Point(20, 76);
            textBoxFilePath.Name = "textBoxFilePath";
            textBoxFilePath.ReadOnly = true;
            textBoxFilePath.Size = new System.Drawing.Size(390, 20);
            textBoxFilePath.TabIndex = 2;
            // 
            // buttonBrowse
            // 
            buttonBrowse.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
            buttonBrowse.Location = new System.Drawing.Point(415, 76);
            buttonBrowse.Name = "buttonBrowse";
            buttonBrowse.Size = new System.Drawing.Size(25, 20);
            buttonBrowse.TabIndex = 3;
            buttonBrowse.Text = "...";
            buttonBrowse.UseVisualStyleBackColor = true;
            buttonBrowse.Click += buttonBrowse_Click;
            // 
            // labelInsertionPoint
            // 
            labelInsertionPoint.AutoSize = true;
            labelInsertionPoint.Location = new System.Drawing.Point(20, 110);
            labelInsertionPoint.Name = "labelInsertionPoint";
            labelInsertionPoint.Size = new System.Drawing.Size(77, 13);
            labelInsertionPoint.TabIndex = 4;
            labelInsertionPoint.Text = "Insertion Point:";
            // 
            // comboBoxInsertionPoint
            // 
            comboBoxInsertionPoint.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            comboBoxInsertionPoint.FormattingEnabled = true;
            comboBoxInsertionPoint.Location = new System.Drawing.Point(20, 127);
            comboBoxInsertionPoint.Name = "comboBoxInsertionPoint";
            comboBoxInsertionPoint.Size = new System.Drawing.Size(200, 21);
            comboBoxInsertionPoint.TabIndex = 5;
            // 
            // labelOffsetX
            // 
            labelOffsetX.AutoSize = true;
            labelOffsetX.Location = new System.Drawing.Point(250, 110);
            labelOffsetX.Name = "labelOffsetX";
            labelOffsetX.Size = new System.Drawing.Size(48, 13);
            labelOffsetX.TabIndex = 6;
            labelOffsetX.Text = "Offset X:";
            // 
            // textBoxOffsetX
            // 
            textBoxOffsetX.Location = new System.Drawing.Point(250, 127);
            textBoxOffsetX.Name = "textBoxOffsetX";
            textBoxOffsetX.Size = new System.Drawing.Size(80, 20);
            textBoxOffsetX.TabIndex = 7;
            textBoxOffsetX.Text = "0";
            // 
            // labelOffsetY
            // 
            labelOffsetY.AutoSize = true;
            labelOffsetY.Location = new System.Drawing.Point(350, 110);
            labelOffsetY.Name = "labelOffsetY";
            labelOffsetY.Size = new System.Drawing.Size(48, 13);
            labelOffsetY.TabIndex = 8;
            labelOffsetY.Text = "Offset Y:";
            // 
            // textBoxOffsetY
            // 
            textBoxOffsetY.Location = new System.Drawing.Point(350, 127);
            textBoxOffsetY.Name = "textBoxOffsetY";
            textBoxOffsetY.Size = new System.Drawing.Size(80, 20);
            textBoxOffsetY.TabIndex = 9;
            textBoxOffsetY.Text = "0";
            // 
            // buttonOK
            // 
            buttonOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            buttonOK.Location = new System.Drawing.Point(316, 338);
            buttonOK.Name = "buttonOK";
            buttonOK.Size = new System.Drawing.Size(75, 23);
            buttonOK.TabIndex = 10;
            buttonOK.Text = "OK";
            buttonOK.UseVisualStyleBackColor = true;
            buttonOK.Click += buttonOK_Click;
            // 
            // buttonCancel
            // 
            buttonCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            buttonCancel.Location = new System.Drawing.Point(397, 338);
            buttonCancel.Name = "buttonCancel";
            buttonCancel.Size = new System.Drawing.Size(75, 23);
            buttonCancel.TabIndex = 11;
            buttonCancel.Text = "Cancel";
            buttonCancel.UseVisualStyleBackColor = true;
            buttonCancel.Click += buttonCancel_Click;
            // 
            // groupBox1
            // 
            groupBox1.Controls.Add(textBoxLayoutName);
            groupBox1.Controls.Add(label1);
            groupBox1.Location = new System.Drawing.Point(12, 231);
            groupBox1.Name = "groupBox1";
            groupBox1.Size = new System.Drawing.Size(460, 93);
            groupBox1.TabIndex = 12;
            groupBox1.TabStop = false;
            groupBox1.Text = "Layout";
            // 
            // textBoxLayoutName
            // 
            textBoxLayoutName.Location = new System.Drawing.Point(20, 43);
            textBoxLayoutName.Name = "textBoxLayoutName";
            textBoxLayoutName.Size = new System.Drawing.Size(202, 20);
            textBoxLayoutName.TabIndex = 1;
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(17, 25);
            label1.Name = "label1";
            label1.Size = new System.Drawing.Size(105, 13);
            label1.TabIndex = 0;
            label1.Text = "Layout copies name:";
            // 
            // label2
            // 
            label2.AutoSize = true;
            label2.Location = new System.Drawing.Point(20, 153);
            label2.Name = "label2";
            label2.Size = new System.Drawing.Size(37, 13);
            label2.TabIndex = 10;
            label2.Text = "Scale:";
            // 
            // textBoxScale
            // 
            textBoxScale.Location = new System.Drawing.Point(20, 170);
            textBoxScale.Name = "textBoxScale";
            textBoxScale.Size = new System.Drawing.Size(80, 20);
            textBoxScale.TabIndex = 11;
            textBoxScale.Text = "0";
            // 
            // NorthArrowSettingsDialog
            // 
            AcceptButton = buttonOK;
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            CancelButton = buttonCancel;
            ClientSize = new System.Drawing.Size(484, 373);
            Controls.Add(groupBox1);
            Controls.Add(groupBoxNorthArrow);
            Controls.Add(buttonOK);
            Controls.Add(buttonCancel);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "NorthArrowSettingsDialog";
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = "North Arrow Settings";
            Load += NorthArrowSettingsDialog_Load;
            Shown += NorthArrowSettingsDialog_Shown;
            groupBoxNorthArrow.ResumeLayout(false);
            groupBoxNorthArrow.PerformLayout();
            groupBox1.ResumeLayout(false);
            groupBox1.PerformLayout();
            ResumeLayout(false);
        }

        #endregion
    }
}
