using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace ModelMaker
{
    [DesignerGenerated()]
    partial class newSubscript : Form
    {

        // Form overrides dispose to clean up the component list.
        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        private System.ComponentModel.IContainer components;

        // NOTE: The following procedure is required by the Windows Form Designer
        // It can be modified using the Windows Form Designer.  
        // Do not modify it using the code editor.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            var resources = new ComponentResourceManager(typeof(newSubscript));
            this.Label1 = new System.Windows.Forms.Label();
            this.txtName = new System.Windows.Forms.TextBox();
            this.Label2 = new System.Windows.Forms.Label();
            this.txtElements = new System.Windows.Forms.TextBox();
            this._btnOK = new System.Windows.Forms.Button();
            this._btnCancel = new System.Windows.Forms.Button();
            this.chkInputsForElements = new System.Windows.Forms.CheckBox();
            this.Label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.cmbElementsType = new System.Windows.Forms.ComboBox();
            this.label5 = new System.Windows.Forms.Label();
            this.chkSeparateReport = new System.Windows.Forms.CheckBox();
            this.SuspendLayout();
            //
            //Label1
            //
            this.Label1.AutoSize = true;
            this.Label1.Location = new System.Drawing.Point(32, 28);
            this.Label1.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(38, 13);
            this.Label1.TabIndex = 0;
            this.Label1.Text = "Name:";
            //
            //txtName
            //
            this.txtName.Location = new System.Drawing.Point(98, 28);
            this.txtName.Margin = new System.Windows.Forms.Padding(2);
            this.txtName.Name = "txtName";
            this.txtName.Size = new System.Drawing.Size(318, 20);
            this.txtName.TabIndex = 1;
            //
            //Label2
            //
            this.Label2.AutoSize = true;
            this.Label2.Location = new System.Drawing.Point(32, 71);
            this.Label2.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(53, 13);
            this.Label2.TabIndex = 2;
            this.Label2.Text = "Elements:";
            //
            //txtElements
            //
            this.txtElements.Location = new System.Drawing.Point(98, 71);
            this.txtElements.Margin = new System.Windows.Forms.Padding(2);
            this.txtElements.Multiline = true;
            this.txtElements.Name = "txtElements";
            this.txtElements.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtElements.Size = new System.Drawing.Size(318, 128);
            this.txtElements.TabIndex = 3;
            //
            //_btnOK
            //
            this._btnOK.Location = new System.Drawing.Point(252, 341);
            this._btnOK.Margin = new System.Windows.Forms.Padding(2);
            this._btnOK.Name = "_btnOK";
            this._btnOK.Size = new System.Drawing.Size(79, 27);
            this._btnOK.TabIndex = 4;
            this._btnOK.Text = "OK";
            this._btnOK.UseVisualStyleBackColor = true;
            this._btnOK.Click += btnOK_Click;
            //
            //_btnCancel
            //
            this._btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this._btnCancel.Location = new System.Drawing.Point(340, 341);
            this._btnCancel.Margin = new System.Windows.Forms.Padding(2);
            this._btnCancel.Name = "_btnCancel";
            this._btnCancel.Size = new System.Drawing.Size(79, 27);
            this._btnCancel.TabIndex = 5;
            this._btnCancel.Text = "Cancel";
            this._btnCancel.UseVisualStyleBackColor = true;
            this._btnCancel.Click += btnCancel_Click;
            //
            //chkInputsForElements
            //
            this.chkInputsForElements.AutoSize = true;
            this.chkInputsForElements.Enabled = false;
            this.chkInputsForElements.Location = new System.Drawing.Point(294, 229);
            this.chkInputsForElements.Name = "chkInputsForElements";
            this.chkInputsForElements.Size = new System.Drawing.Size(15, 14);
            this.chkInputsForElements.TabIndex = 7;
            this.chkInputsForElements.UseVisualStyleBackColor = true;
            this.chkInputsForElements.Visible = false;
            //
            //Label3
            //
            this.Label3.AutoSize = true;
            this.Label3.Location = new System.Drawing.Point(32, 287);
            this.Label3.Name = "Label3";
            this.Label3.Size = new System.Drawing.Size(209, 13);
            this.Label3.TabIndex = 9;
            this.Label3.Text = "Create a separate report for each element?";
            //
            //label4
            //
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(32, 257);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(143, 13);
            this.label4.TabIndex = 10;
            this.label4.Text = "What type are the elements?";
            //
            //cmbElementsType
            //
            this.cmbElementsType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbElementsType.FormattingEnabled = true;
            this.cmbElementsType.Items.AddRange(new object[] {
			"Numeric",
			"Date",
			"Other/Standard"
		});
            this.cmbElementsType.Location = new System.Drawing.Point(238, 249);
            this.cmbElementsType.Name = "cmbElementsType";
            this.cmbElementsType.Size = new System.Drawing.Size(177, 21);
            this.cmbElementsType.TabIndex = 11;
            //
            //label5
            //
            this.label5.AutoSize = true;
            this.label5.Location = new System.Drawing.Point(32, 229);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(257, 13);
            this.label5.TabIndex = 12;
            this.label5.Text = "Add inputs to allow user to vary element names later?";
            this.label5.Visible = false;
            //
            //chkSeparateReport
            //
            this.chkSeparateReport.AutoSize = true;
            this.chkSeparateReport.Location = new System.Drawing.Point(294, 287);
            this.chkSeparateReport.Name = "chkSeparateReport";
            this.chkSeparateReport.Size = new System.Drawing.Size(15, 14);
            this.chkSeparateReport.TabIndex = 13;
            this.chkSeparateReport.UseVisualStyleBackColor = true;
            //
            //newSubscript
            //
            this.AcceptButton = this._btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.CancelButton = this._btnCancel;
            this.ClientSize = new System.Drawing.Size(446, 379);
            this.Controls.Add(this.chkSeparateReport);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.cmbElementsType);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.Label3);
            this.Controls.Add(this.chkInputsForElements);
            this.Controls.Add(this._btnCancel);
            this.Controls.Add(this._btnOK);
            this.Controls.Add(this.txtElements);
            this.Controls.Add(this.Label2);
            this.Controls.Add(this.txtName);
            this.Controls.Add(this.Label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "newSubscript";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Create or modify array";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        internal System.Windows.Forms.Label Label1;
        internal System.Windows.Forms.TextBox txtName;
        internal System.Windows.Forms.Label Label2;
        internal System.Windows.Forms.TextBox txtElements;
        private System.Windows.Forms.Button _btnOK;

        internal System.Windows.Forms.Button btnOK
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _btnOK;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_btnOK != null)
                {
                    _btnOK.Click -= btnOK_Click;
                }

                _btnOK = value;
                if (_btnOK != null)
                {
                    _btnOK.Click += btnOK_Click;
                }
            }
        }

        private System.Windows.Forms.Button _btnCancel;

        internal System.Windows.Forms.Button btnCancel
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                return _btnCancel;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            set
            {
                if (_btnCancel != null)
                {
                    _btnCancel.Click -= btnCancel_Click;
                }

                _btnCancel = value;
                if (_btnCancel != null)
                {
                    _btnCancel.Click += btnCancel_Click;
                }
            }
        }

        internal System.Windows.Forms.CheckBox chkInputsForElements;
        internal System.Windows.Forms.Label Label3;
        internal System.Windows.Forms.Label label4;
        internal System.Windows.Forms.ComboBox cmbElementsType;
        internal System.Windows.Forms.Label label5;
        internal System.Windows.Forms.CheckBox chkSeparateReport;
    }
}
