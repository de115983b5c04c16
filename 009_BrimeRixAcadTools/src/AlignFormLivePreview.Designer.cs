namespace BrimeRix.Acad.Tools
{
    partial class AlignFormLivePreview
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.GroupBox grpAlignBy;
        private System.Windows.Forms.Button btnTopLeft;
        private System.Windows.Forms.Button btnCenter;
        private System.Windows.Forms.Button btnMiddleRight;
        private System.Windows.Forms.Button btnMiddleLeft;
        private System.Windows.Forms.Button btnBottomCenter;
        private System.Windows.Forms.Button btnBottomRight;
        private System.Windows.Forms.Button btnBottomLeft;
        private System.Windows.Forms.Button btnTopCenter;
        private System.Windows.Forms.Button btnTopRight;
        private System.Windows.Forms.CheckBox chbRotate;
        private System.Windows.Forms.Button btnOK;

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
            this.grpAlignBy = new System.Windows.Forms.GroupBox();
            this.chbRotate = new System.Windows.Forms.CheckBox();
            this.btnCenter = new System.Windows.Forms.Button();
            this.btnMiddleRight = new System.Windows.Forms.Button();
            this.btnMiddleLeft = new System.Windows.Forms.Button();
            this.btnBottomCenter = new System.Windows.Forms.Button();
            this.btnBottomRight = new System.Windows.Forms.Button();
            this.btnBottomLeft = new System.Windows.Forms.Button();
            this.btnTopCenter = new System.Windows.Forms.Button();
            this.btnTopRight = new System.Windows.Forms.Button();
            this.btnTopLeft = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new System.Windows.Forms.Button();
            this.grpAlignBy.SuspendLayout();
            this.SuspendLayout();
            // 
            // grpAlignBy
            // 
            this.grpAlignBy.Controls.Add(this.chbRotate);
            this.grpAlignBy.Controls.Add(this.btnCenter);
            this.grpAlignBy.Controls.Add(this.btnMiddleRight);
            this.grpAlignBy.Controls.Add(this.btnMiddleLeft);
            this.grpAlignBy.Controls.Add(this.btnBottomCenter);
            this.grpAlignBy.Controls.Add(this.btnBottomRight);
            this.grpAlignBy.Controls.Add(this.btnBottomLeft);
            this.grpAlignBy.Controls.Add(this.btnTopCenter);
            this.grpAlignBy.Controls.Add(this.btnTopRight);
            this.grpAlignBy.Controls.Add(this.btnTopLeft);
            this.grpAlignBy.Location = new System.Drawing.Point(13, 12);
            this.grpAlignBy.Name = "grpAlignBy";
            this.grpAlignBy.Size = new System.Drawing.Size(178, 183);
            this.grpAlignBy.TabIndex = 0;
            this.grpAlignBy.TabStop = false;
            this.grpAlignBy.Text = "Align by:";
            // 
            // chbRotate
            // 
            this.chbRotate.Location = new System.Drawing.Point(37, 154);
            this.chbRotate.Name = "chbRotate";
            this.chbRotate.Size = new System.Drawing.Size(95, 17);
            this.chbRotate.TabIndex = 10;
            this.chbRotate.Text = "Rotate objects";
            this.chbRotate.UseVisualStyleBackColor = true;
            this.chbRotate.CheckedChanged += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnCenter
            // 
            this.btnCenter.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnCenter.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnCenter.FlatAppearance.BorderSize = 0;
            this.btnCenter.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCenter.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignMiddleCenter_32;
            this.btnCenter.Location = new System.Drawing.Point(72, 64);
            this.btnCenter.Margin = new System.Windows.Forms.Padding(0);
            this.btnCenter.Name = "btnCenter";
            this.btnCenter.Size = new System.Drawing.Size(32, 32);
            this.btnCenter.TabIndex = 5;
            this.btnCenter.UseMnemonic = false;
            this.btnCenter.UseVisualStyleBackColor = true;
            this.btnCenter.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnMiddleRight
            // 
            this.btnMiddleRight.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnMiddleRight.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnMiddleRight.FlatAppearance.BorderSize = 0;
            this.btnMiddleRight.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMiddleRight.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignMiddleRight_32;
            this.btnMiddleRight.Location = new System.Drawing.Point(128, 64);
            this.btnMiddleRight.Margin = new System.Windows.Forms.Padding(0);
            this.btnMiddleRight.Name = "btnMiddleRight";
            this.btnMiddleRight.Size = new System.Drawing.Size(32, 32);
            this.btnMiddleRight.TabIndex = 6;
            this.btnMiddleRight.UseMnemonic = false;
            this.btnMiddleRight.UseVisualStyleBackColor = true;
            this.btnMiddleRight.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnMiddleLeft
            // 
            this.btnMiddleLeft.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnMiddleLeft.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnMiddleLeft.FlatAppearance.BorderSize = 0;
            this.btnMiddleLeft.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnMiddleLeft.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignMiddleLeft_32;
            this.btnMiddleLeft.Location = new System.Drawing.Point(16, 64);
            this.btnMiddleLeft.Margin = new System.Windows.Forms.Padding(0);
            this.btnMiddleLeft.Name = "btnMiddleLeft";
            this.btnMiddleLeft.Size = new System.Drawing.Size(32, 32);
            this.btnMiddleLeft.TabIndex = 4;
            this.btnMiddleLeft.UseMnemonic = false;
            this.btnMiddleLeft.UseVisualStyleBackColor = true;
            this.btnMiddleLeft.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnBottomCenter
            // 
            this.btnBottomCenter.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnBottomCenter.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnBottomCenter.FlatAppearance.BorderSize = 0;
            this.btnBottomCenter.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnBottomCenter.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignBottomCenter_32;
            this.btnBottomCenter.Location = new System.Drawing.Point(72, 106);
            this.btnBottomCenter.Margin = new System.Windows.Forms.Padding(0);
            this.btnBottomCenter.Name = "btnBottomCenter";
            this.btnBottomCenter.Size = new System.Drawing.Size(32, 32);
            this.btnBottomCenter.TabIndex = 8;
            this.btnBottomCenter.UseMnemonic = false;
            this.btnBottomCenter.UseVisualStyleBackColor = true;
            this.btnBottomCenter.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnBottomRight
            // 
            this.btnBottomRight.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnBottomRight.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnBottomRight.FlatAppearance.BorderSize = 0;
            this.btnBottomRight.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnBottomRight.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignBottomRight_32;
            this.btnBottomRight.Location = new System.Drawing.Point(128, 106);
            this.btnBottomRight.Margin = new System.Windows.Forms.Padding(0);
            this.btnBottomRight.Name = "btnBottomRight";
            this.btnBottomRight.Size = new System.Drawing.Size(32, 32);
            this.btnBottomRight.TabIndex = 9;
            this.btnBottomRight.UseMnemonic = false;
            this.btnBottomRight.UseVisualStyleBackColor = true;
            this.btnBottomRight.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnBottomLeft
            // 
            this.btnBottomLeft.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnBottomLeft.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnBottomLeft.FlatAppearance.BorderSize = 0;
            this.btnBottomLeft.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnBottomLeft.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignBottomLeft_32;
            this.btnBottomLeft.Location = new System.Drawing.Point(16, 106);
            this.btnBottomLeft.Margin = new System.Windows.Forms.Padding(0);
            this.btnBottomLeft.Name = "btnBottomLeft";
            this.btnBottomLeft.Size = new System.Drawing.Size(32, 32);
            this.btnBottomLeft.TabIndex = 7;
            this.btnBottomLeft.UseMnemonic = false;
            this.btnBottomLeft.UseVisualStyleBackColor = true;
            this.btnBottomLeft.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnTopCenter
            // 
            this.btnTopCenter.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnTopCenter.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnTopCenter.FlatAppearance.BorderSize = 0;
            this.btnTopCenter.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnTopCenter.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignTopCenter_32;
            this.btnTopCenter.Location = new System.Drawing.Point(72, 22);
            this.btnTopCenter.Margin = new System.Windows.Forms.Padding(0);
            this.btnTopCenter.Name = "btnTopCenter";
            this.btnTopCenter.Size = new System.Drawing.Size(32, 32);
            this.btnTopCenter.TabIndex = 2;
            this.btnTopCenter.UseMnemonic = false;
            this.btnTopCenter.UseVisualStyleBackColor = true;
            this.btnTopCenter.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnTopRight
            // 
            this.btnTopRight.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnTopRight.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnTopRight.FlatAppearance.BorderSize = 0;
            this.btnTopRight.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnTopRight.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignTopRight_32;
            this.btnTopRight.Location = new System.Drawing.Point(128, 22);
            this.btnTopRight.Margin = new System.Windows.Forms.Padding(0);
            this.btnTopRight.Name = "btnTopRight";
            this.btnTopRight.Size = new System.Drawing.Size(32, 32);
            this.btnTopRight.TabIndex = 3;
            this.btnTopRight.UseMnemonic = false;
            this.btnTopRight.UseVisualStyleBackColor = true;
            this.btnTopRight.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnTopLeft
            // 
            this.btnTopLeft.BackColor = System.Drawing.SystemColors.Control;
            this.btnTopLeft.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnTopLeft.FlatAppearance.BorderColor = System.Drawing.SystemColors.ActiveBorder;
            this.btnTopLeft.FlatAppearance.BorderSize = 0;
            this.btnTopLeft.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnTopLeft.Image = global::BrimeRix.Acad.Tools.Properties.Resources.AlignTopLeft_32;
            this.btnTopLeft.Location = new System.Drawing.Point(16, 22);
            this.btnTopLeft.Margin = new System.Windows.Forms.Padding(0);
            this.btnTopLeft.Name = "btnTopLeft";
            this.btnTopLeft.Size = new System.Drawing.Size(32, 32);
            this.btnTopLeft.TabIndex = 1;
            this.btnTopLeft.UseMnemonic = false;
            this.btnTopLeft.UseVisualStyleBackColor = false;
            this.btnTopLeft.Click += new System.EventHandler(this.Align_Buttons_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(105, 206);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(86, 23);
            this.btnCancel.TabIndex = 12;
            this.btnCancel.Text = "&Cancel";
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
            this.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOK.Location = new System.Drawing.Point(13, 206);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(86, 23);
            this.btnOK.TabIndex = 11;
            this.btnOK.Text = "&Ok";
            this.btnOK.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // AlignFormLivePreview
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(204, 241);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.grpAlignBy);
            this.Controls.Add(this.btnCancel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(155, 240);
            this.Name = "AlignFormLivePreview";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Align";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.AlignFormLivePreview_FormClosing);
            this.Load += new System.EventHandler(this.AlignFormLivePreview_Load);
            this.Shown += new System.EventHandler(this.AlignFormLivePreview_Shown);
            this.grpAlignBy.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
