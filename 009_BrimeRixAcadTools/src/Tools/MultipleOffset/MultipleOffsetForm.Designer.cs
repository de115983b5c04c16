namespace BrimeRix.Acad.Tools.Tools.MultipleOffset
{
    partial class MultipleOffsetForm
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MultipleOffsetForm));
            this.offsetCombo = new System.Windows.Forms.ComboBox();
            this.okBtn = new System.Windows.Forms.Button();
            this.cancelBtn = new System.Windows.Forms.Button();
            this.addBtn = new System.Windows.Forms.Button();
            this.removeBtn = new System.Windows.Forms.Button();
            this.changeSide = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // offsetCombo
            // 
            this.offsetCombo.FormattingEnabled = true;
            this.offsetCombo.Location = new System.Drawing.Point(12, 17);
            this.offsetCombo.Name = "offsetCombo";
            this.offsetCombo.Size = new System.Drawing.Size(444, 21);
            this.offsetCombo.TabIndex = 0;
            // 
            // okBtn
            // 
            this.okBtn.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.okBtn.Location = new System.Drawing.Point(381, 54);
            this.okBtn.Name = "okBtn";
            this.okBtn.Size = new System.Drawing.Size(75, 23);
            this.okBtn.TabIndex = 1;
            this.okBtn.Text = "OK";
            this.okBtn.UseVisualStyleBackColor = true;
            this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
            // 
            // cancelBtn
            // 
            this.cancelBtn.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelBtn.Location = new System.Drawing.Point(462, 54);
            this.cancelBtn.Name = "cancelBtn";
            this.cancelBtn.Size = new System.Drawing.Size(75, 23);
            this.cancelBtn.TabIndex = 2;
            this.cancelBtn.Text = "Cancel";
            this.cancelBtn.UseVisualStyleBackColor = true;
            this.cancelBtn.Click += new System.EventHandler(this.cancelBtn_Click);
            // 
            // addBtn
            // 
            this.addBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.addBtn.Image = global::BrimeRix.Acad.Tools.Properties.Resources.Add_16;
            this.addBtn.Location = new System.Drawing.Point(475, 12);
            this.addBtn.Name = "addBtn";
            this.addBtn.Size = new System.Drawing.Size(28, 28);
            this.addBtn.TabIndex = 3;
            this.addBtn.UseVisualStyleBackColor = true;
            this.addBtn.Click += new System.EventHandler(this.addBtn_Click);
            // 
            // removeBtn
            // 
            this.removeBtn.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.removeBtn.Image = global::BrimeRix.Acad.Tools.Properties.Resources.Cancel_16;
            this.removeBtn.Location = new System.Drawing.Point(509, 12);
            this.removeBtn.Name = "removeBtn";
            this.removeBtn.Size = new System.Drawing.Size(28, 28);
            this.removeBtn.TabIndex = 4;
            this.removeBtn.UseVisualStyleBackColor = true;
            this.removeBtn.Click += new System.EventHandler(this.removeBtn_Click);
            // 
            // changeSide
            // 
            this.changeSide.Image = ((System.Drawing.Image)(resources.GetObject("changeSide.Image")));
            this.changeSide.Location = new System.Drawing.Point(12, 49);
            this.changeSide.Name = "changeSide";
            this.changeSide.Size = new System.Drawing.Size(28, 28);
            this.changeSide.TabIndex = 5;
            this.changeSide.UseVisualStyleBackColor = true;
            this.changeSide.Click += new System.EventHandler(this.changeSide_Click);
            // 
            // MultipleOffsetForm
            // 
            this.AcceptButton = this.okBtn;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.cancelBtn;
            this.ClientSize = new System.Drawing.Size(549, 89);
            this.Controls.Add(this.changeSide);
            this.Controls.Add(this.removeBtn);
            this.Controls.Add(this.addBtn);
            this.Controls.Add(this.cancelBtn);
            this.Controls.Add(this.okBtn);
            this.Controls.Add(this.offsetCombo);
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(565, 128);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(565, 128);
            this.Name = "MultipleOffsetForm";
            this.ShowInTaskbar = false;
            this.Text = "Multiple Offset";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.MultipleOffsetForm_FormClosing);
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.MultipleOffsetForm_FormClosed);
            this.Load += new System.EventHandler(this.MultipleOffsetForm_Load);
            this.Shown += new System.EventHandler(this.MultipleOffsetForm_Shown);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ComboBox offsetCombo;
        private System.Windows.Forms.Button okBtn;
        private System.Windows.Forms.Button cancelBtn;
        private System.Windows.Forms.Button addBtn;
        private System.Windows.Forms.Button removeBtn;
        private System.Windows.Forms.Button changeSide;
    }
}
