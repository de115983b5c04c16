namespace BrimeRix.Acad.Tools.Tools.GeneralSettings
{
    partial class FormGeneralSettings
    {
        /// <summary>
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.CheckBox chkContMenus;
        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.CheckBox chkEnableXPline;
        private System.Windows.Forms.CheckBox checkBoxDisableUpdates;

        /// <summary>
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Windows Form-Designer generierter Code

        /// <summary>
        /// Erforderliche Methode für die Designerunterstützung.
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            this.chkContMenus = new System.Windows.Forms.CheckBox();
            this.btnOk = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.chkEnableXPline = new System.Windows.Forms.CheckBox();
            this.checkBoxDisableUpdates = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            // 
            // chkContMenus
            // 
            this.chkContMenus.AutoSize = true;
            this.chkContMenus.Checked = true;
            this.chkContMenus.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkContMenus.Location = new System.Drawing.Point(12, 12);
            this.chkContMenus.Name = "chkContMenus";
            this.chkContMenus.Size = new System.Drawing.Size(163, 17);
            this.chkContMenus.TabIndex = 0;
            this.chkContMenus.Text = "Show Mitero contextual menus";
            this.chkContMenus.UseVisualStyleBackColor = true;
            // 
            // btnOk
            // 
            this.btnOk.Location = new System.Drawing.Point(355, 81);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(75, 23);
            this.btnOk.TabIndex = 1;
            this.btnOk.Text = "Ok";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(274, 81);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            // 
            // chkEnableXPline
            // 
            this.chkEnableXPline.AutoSize = true;
            this.chkEnableXPline.Checked = true;
            this.chkEnableXPline.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkEnableXPline.Location = new System.Drawing.Point(12, 35);
            this.chkEnableXPline.Name = "chkEnableXPline";
            this.chkEnableXPline.Size = new System.Drawing.Size(151, 17);
            this.chkEnableXPline.TabIndex = 3;
            this.chkEnableXPline.Text = "Enable Extended Polylines";
            this.chkEnableXPline.UseVisualStyleBackColor = true;
            // 
            // checkBoxDisableUpdates
            // 
            this.checkBoxDisableUpdates.AutoSize = true;
            this.checkBoxDisableUpdates.Checked = true;
            this.checkBoxDisableUpdates.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBoxDisableUpdates.Location = new System.Drawing.Point(12, 58);
            this.checkBoxDisableUpdates.Name = "checkBoxDisableUpdates";
            this.checkBoxDisableUpdates.Size = new System.Drawing.Size(151, 17);
            this.checkBoxDisableUpdates.TabIndex = 4;
            this.checkBoxDisableUpdates.Text = "Disable automatic updates";
            this.checkBoxDisableUpdates.UseVisualStyleBackColor = true;
            // 
            // FormGeneralSettings
            // 
            this.AcceptButton = this.btnOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(442, 116);
            this.Controls.Add(this.checkBoxDisableUpdates);
            this.Controls.Add(this.chkEnableXPline);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.chkContMenus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormGeneralSettings";
            this.ShowInTaskbar = false;
            this.Text = "General Settings";
            this.Load += new System.EventHandler(this.FormGeneralSettings_Load);
            this.Shown += new System.EventHandler(this.FormGeneralSettings_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
