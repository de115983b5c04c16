namespace BrimeRix.Acad.Tools
{
    partial class TotalLengthForm
    {
        private System.ComponentModel.IContainer components = null;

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
            this.components = new System.ComponentModel.Container();
            this.btnOk = new System.Windows.Forms.Button();
            this.grbData = new System.Windows.Forms.GroupBox();
            this.btnCopyTotalLength = new System.Windows.Forms.Button();
            this.txtTotalLength = new System.Windows.Forms.TextBox();
            this.txtTotalCount = new System.Windows.Forms.TextBox();
            this.lblTotalLength = new System.Windows.Forms.Label();
            this.lblTotalCount = new System.Windows.Forms.Label();
            this.dgvTotals = new System.Windows.Forms.DataGridView();
            this.tltHint = new System.Windows.Forms.ToolTip(this.components);
            this.grbData.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvTotals)).BeginInit();
            this.SuspendLayout();
            // 
            // btnOk
            // 
            this.btnOk.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOk.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnOk.Location = new System.Drawing.Point(347, 376);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(75, 23);
            this.btnOk.TabIndex = 3;
            this.btnOk.Text = "OK";
            this.btnOk.UseVisualStyleBackColor = true;
            this.btnOk.Click += new System.EventHandler(this.btnOk_Click);
            // 
            // grbData
            // 
            this.grbData.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grbData.Controls.Add(this.btnCopyTotalLength);
            this.grbData.Controls.Add(this.txtTotalLength);
            this.grbData.Controls.Add(this.txtTotalCount);
            this.grbData.Controls.Add(this.lblTotalLength);
            this.grbData.Controls.Add(this.lblTotalCount);
            this.grbData.Controls.Add(this.dgvTotals);
            this.grbData.Location = new System.Drawing.Point(12, 12);
            this.grbData.Name = "grbData";
            this.grbData.Size = new System.Drawing.Size(410, 350);
            this.grbData.TabIndex = 4;
            this.grbData.TabStop = false;
            this.grbData.Text = "Items";
            // 
            // btnCopyTotalLength
            // 
            this.btnCopyTotalLength.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCopyTotalLength.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.btnCopyTotalLength.CausesValidation = false;
            this.btnCopyTotalLength.Image = global::BrimeRix.Acad.Tools.Properties.Resources.Copy_16;
            this.btnCopyTotalLength.Location = new System.Drawing.Point(381, 321);
            this.btnCopyTotalLength.Name = "btnCopyTotalLength";
            this.btnCopyTotalLength.Size = new System.Drawing.Size(24, 24);
            this.btnCopyTotalLength.TabIndex = 2;
            this.btnCopyTotalLength.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.tltHint.SetToolTip(this.btnCopyTotalLength, "Copy to clipboard");
            this.btnCopyTotalLength.UseVisualStyleBackColor = true;
            this.btnCopyTotalLength.Click += new System.EventHandler(this.btnCopyTotalLength_Click);
            // 
            // txtTotalLength
            // 
            this.txtTotalLength.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtTotalLength.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtTotalLength.CausesValidation = false;
            this.txtTotalLength.Cursor = System.Windows.Forms.Cursors.Default;
            this.txtTotalLength.Location = new System.Drawing.Point(90, 324);
            this.txtTotalLength.Name = "txtTotalLength";
            this.txtTotalLength.ReadOnly = true;
            this.txtTotalLength.Size = new System.Drawing.Size(285, 20);
            this.txtTotalLength.TabIndex = 0;
            this.txtTotalLength.TabStop = false;
            // 
            // txtTotalCount
            // 
            this.txtTotalCount.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtTotalCount.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtTotalCount.CausesValidation = false;
            this.txtTotalCount.Cursor = System.Windows.Forms.Cursors.Default;
            this.txtTotalCount.Location = new System.Drawing.Point(90, 300);
            this.txtTotalCount.Name = "txtTotalCount";
            this.txtTotalCount.ReadOnly = true;
            this.txtTotalCount.Size = new System.Drawing.Size(285, 20);
            this.txtTotalCount.TabIndex = 0;
            this.txtTotalCount.TabStop = false;
            // 
            // lblTotalLength
            // 
            this.lblTotalLength.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblTotalLength.AutoSize = true;
            this.lblTotalLength.Location = new System.Drawing.Point(6, 324);
            this.lblTotalLength.Name = "lblTotalLength";
            this.lblTotalLength.Size = new System.Drawing.Size(66, 13);
            this.lblTotalLength.TabIndex = 2;
            this.lblTotalLength.Text = "Total length:";
            // 
            // lblTotalCount
            // 
            this.lblTotalCount.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblTotalCount.AutoSize = true;
            this.lblTotalCount.Location = new System.Drawing.Point(6, 300);
            this.lblTotalCount.Name = "lblTotalCount";
            this.lblTotalCount.Size = new System.Drawing.Size(64, 13);
            this.lblTotalCount.TabIndex = 0;
            this.lblTotalCount.Text = "Total count:";
            // 
            // dgvTotals
            // 
            this.dgvTotals.AllowUserToAddRows = false;
            this.dgvTotals.AllowUserToDeleteRows = false;
            this.dgvTotals.AllowUserToResizeRows = false;
            this.dgvTotals.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
            | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvTotals.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells;
            this.dgvTotals.CausesValidation = false;
            this.dgvTotals.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvTotals.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
            this.dgvTotals.Location = new System.Drawing.Point(6, 19);
            this.dgvTotals.MultiSelect = false;
            this.dgvTotals.Name = "dgvTotals";
            this.dgvTotals.ReadOnly = true;
            this.dgvTotals.RowHeadersVisible = false;
            this.dgvTotals.RowTemplate.ReadOnly = true;
            this.dgvTotals.ScrollBars = System.Windows.Forms.ScrollBars.Horizontal;
            this.dgvTotals.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvTotals.ShowCellErrors = false;
            this.dgvTotals.ShowEditingIcon = false;
            this.dgvTotals.ShowRowErrors = false;
            this.dgvTotals.Size = new System.Drawing.Size(398, 272);
            this.dgvTotals.StandardTab = true;
            this.dgvTotals.TabIndex = 1;
            // 
            // TotalLengthForm
            // 
            this.AcceptButton = this.btnOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnOk;
            this.CausesValidation = false;
            this.ClientSize = new System.Drawing.Size(434, 411);
            this.Controls.Add(this.grbData);
            this.Controls.Add(this.btnOk);
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(750, 750);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(450, 450);
            this.Name = "TotalLengthForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Total Length";
            this.Load += new System.EventHandler(this.TotalLengthForm_Load);
            this.Shown += new System.EventHandler(this.TotalLengthForm_Shown);
            this.grbData.ResumeLayout(false);
            this.grbData.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgvTotals)).EndInit();
            this.ResumeLayout(false);

        }

        private System.Windows.Forms.Button btnOk;
        private System.Windows.Forms.GroupBox grbData;
        private System.Windows.Forms.Button btnCopyTotalLength;
        private System.Windows.Forms.ToolTip tltHint;
        private System.Windows.Forms.TextBox txtTotalLength;
        private System.Windows.Forms.TextBox txtTotalCount;
        private System.Windows.Forms.Label lblTotalLength;
        private System.Windows.Forms.Label lblTotalCount;
        private System.Windows.Forms.DataGridView dgvTotals;
    }
}
