using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace BrimeRix.Acad.Tools.Tools.MultipleOffset
{
    partial class RemoveSettingsForm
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
            this.cancelBtn = new System.Windows.Forms.Button();
            this.okBtn = new System.Windows.Forms.Button();
            this.settingsCLB = new System.Windows.Forms.CheckedListBox();
            this.SuspendLayout();
            // 
            // cancelBtn
            // 
            this.cancelBtn.Anchor = ((AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Right));
            this.cancelBtn.Location = new System.Drawing.Point(315, 252);
            this.cancelBtn.Name = "cancelBtn";
            this.cancelBtn.Size = new System.Drawing.Size(75, 23);
            this.cancelBtn.TabIndex = 4;
            this.cancelBtn.Text = "Cancel";
            this.cancelBtn.UseVisualStyleBackColor = true;
            this.cancelBtn.Click += new System.EventHandler(this.cancelBtn_Click);
            // 
            // okBtn
            // 
            this.okBtn.Anchor = ((AnchorStyles)(AnchorStyles.Bottom | AnchorStyles.Right));
            this.okBtn.Location = new System.Drawing.Point(234, 252);
            this.okBtn.Name = "okBtn";
            this.okBtn.Size = new System.Drawing.Size(75, 23);
            this.okBtn.TabIndex = 3;
            this.okBtn.Text = "OK";
            this.okBtn.UseVisualStyleBackColor = true;
            this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
            // 
            // settingsCLB
            // 
            this.settingsCLB.Anchor = ((AnchorStyles)(AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right));
            this.settingsCLB.FormattingEnabled = true;
            this.settingsCLB.Location = new System.Drawing.Point(13, 13);
            this.settingsCLB.Name = "settingsCLB";
            this.settingsCLB.Size = new System.Drawing.Size(377, 229);
            this.settingsCLB.TabIndex = 5;
            // 
            // RemoveSettingsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(402, 287);
            this.Controls.Add(this.settingsCLB);
            this.Controls.Add(this.cancelBtn);
            this.Controls.Add(this.okBtn);
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(418, 326);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(418, 326);
            this.Name = "RemoveSettingsForm";
            this.ShowInTaskbar = false;
            this.Text = "Remove Saved Offsets";
            this.Load += new System.EventHandler(this.RemoveSettingsForm_Load);
            this.Shown += new System.EventHandler(this.RemoveSettingsForm_Shown);
            this.ResumeLayout(false);

        }

        #endregion

        /// <summary>
        /// listbox control of the settings
        /// </summary>
        private System.Windows.Forms.CheckedListBox settingsCLB;

        /// <summary>
        /// Ok button
        /// </summary>
        private System.Windows.Forms.Button okBtn;

        /// <summary>
        /// Cancel button
        /// </summary>
        private System.Windows.Forms.Button cancelBtn;
    }
}
