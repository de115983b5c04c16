namespace DataImportExport
{
	partial class CompareDateColumns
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
			this.lblInfo = new System.Windows.Forms.Label();
			this.dgvPeriods = new System.Windows.Forms.DataGridView();
			this.colPosition = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.colModel = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.colImported = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.cmdOK = new System.Windows.Forms.Button();
			this.cmdResort = new System.Windows.Forms.Button();
			((System.ComponentModel.ISupportInitialize)(this.dgvPeriods)).BeginInit();
			this.SuspendLayout();
			//
			// lblInfo
			//
			this.lblInfo.Location = new System.Drawing.Point(12, 9);
			this.lblInfo.Name = "lblInfo";
			this.lblInfo.Size = new System.Drawing.Size(400, 30);
			this.lblInfo.TabIndex = 0;
			this.lblInfo.Text = "The imported columns do not match the model periods. Import them as they are, column by column, or resort them?";
			//
			// dgvPeriods
			//
			this.dgvPeriods.AllowUserToAddRows = false;
			this.dgvPeriods.AllowUserToDeleteRows = false;
			this.dgvPeriods.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.dgvPeriods.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
			this.dgvPeriods.BackgroundColor = System.Drawing.SystemColors.Window;
			this.dgvPeriods.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.dgvPeriods.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
			this.colPosition,
			this.colModel,
			this.colImported});
			this.dgvPeriods.Location = new System.Drawing.Point(12, 42);
			this.dgvPeriods.Name = "dgvPeriods";
			this.dgvPeriods.ReadOnly = true;
			this.dgvPeriods.RowHeadersVisible = false;
			this.dgvPeriods.Size = new System.Drawing.Size(400, 250);
			this.dgvPeriods.TabIndex = 1;
			//
			// colPosition
			//
			this.colPosition.FillWeight = 30F;
			this.colPosition.HeaderText = "#";
			this.colPosition.Name = "colPosition";
			//
			// colModel
			//
			this.colModel.HeaderText = "Model period";
			this.colModel.Name = "colModel";
			//
			// colImported
			//
			this.colImported.HeaderText = "Imported column";
			this.colImported.Name = "colImported";
			//
			// cmdOK
			//
			this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.cmdOK.Location = new System.Drawing.Point(246, 302);
			this.cmdOK.Name = "cmdOK";
			this.cmdOK.Size = new System.Drawing.Size(79, 27);
			this.cmdOK.TabIndex = 2;
			this.cmdOK.Text = "Import as is";
			this.cmdOK.UseVisualStyleBackColor = true;
			this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
			//
			// cmdResort
			//
			this.cmdResort.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.cmdResort.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdResort.Location = new System.Drawing.Point(333, 302);
			this.cmdResort.Name = "cmdResort";
			this.cmdResort.Size = new System.Drawing.Size(79, 27);
			this.cmdResort.TabIndex = 3;
			this.cmdResort.Text = "Resort";
			this.cmdResort.UseVisualStyleBackColor = true;
			this.cmdResort.Click += new System.EventHandler(this.cmdResort_Click);
			//
			// CompareDateColumns
			//
			this.AcceptButton = this.cmdOK;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Window;
			this.CancelButton = this.cmdResort;
			this.ClientSize = new System.Drawing.Size(424, 341);
			this.Controls.Add(this.cmdResort);
			this.Controls.Add(this.cmdOK);
			this.Controls.Add(this.dgvPeriods);
			this.Controls.Add(this.lblInfo);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "CompareDateColumns";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Compare the imported periods";
			((System.ComponentModel.ISupportInitialize)(this.dgvPeriods)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

		internal System.Windows.Forms.Label lblInfo;
		internal System.Windows.Forms.DataGridView dgvPeriods;
		internal System.Windows.Forms.DataGridViewTextBoxColumn colPosition;
		internal System.Windows.Forms.DataGridViewTextBoxColumn colModel;
		internal System.Windows.Forms.DataGridViewTextBoxColumn colImported;
		internal System.Windows.Forms.Button cmdOK;
		internal System.Windows.Forms.Button cmdResort;
	}
}
