namespace DataImportExport
{
	partial class DTColumnsMapping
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
			this.dgvMapping = new System.Windows.Forms.DataGridView();
			this.colField = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.colChoice = new System.Windows.Forms.DataGridViewComboBoxColumn();
			this.cmdOK = new System.Windows.Forms.Button();
			this.cmdCancel = new System.Windows.Forms.Button();
			((System.ComponentModel.ISupportInitialize)(this.dgvMapping)).BeginInit();
			this.SuspendLayout();
			//
			// dgvMapping
			//
			this.dgvMapping.AllowUserToAddRows = false;
			this.dgvMapping.AllowUserToDeleteRows = false;
			this.dgvMapping.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
			this.dgvMapping.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
			this.dgvMapping.BackgroundColor = System.Drawing.SystemColors.Window;
			this.dgvMapping.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.dgvMapping.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
			this.colField,
			this.colChoice});
			this.dgvMapping.Location = new System.Drawing.Point(12, 12);
			this.dgvMapping.Name = "dgvMapping";
			this.dgvMapping.RowHeadersVisible = false;
			this.dgvMapping.Size = new System.Drawing.Size(400, 280);
			this.dgvMapping.TabIndex = 0;
			//
			// colField
			//
			this.colField.HeaderText = "Name";
			this.colField.Name = "colField";
			this.colField.ReadOnly = true;
			//
			// colChoice
			//
			this.colChoice.HeaderText = "Type";
			this.colChoice.Name = "colChoice";
			//
			// cmdOK
			//
			this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.cmdOK.Location = new System.Drawing.Point(246, 302);
			this.cmdOK.Name = "cmdOK";
			this.cmdOK.Size = new System.Drawing.Size(79, 27);
			this.cmdOK.TabIndex = 1;
			this.cmdOK.Text = "OK";
			this.cmdOK.UseVisualStyleBackColor = true;
			this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
			//
			// cmdCancel
			//
			this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdCancel.Location = new System.Drawing.Point(333, 302);
			this.cmdCancel.Name = "cmdCancel";
			this.cmdCancel.Size = new System.Drawing.Size(79, 27);
			this.cmdCancel.TabIndex = 2;
			this.cmdCancel.Text = "Cancel";
			this.cmdCancel.UseVisualStyleBackColor = true;
			this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
			//
			// DTColumnsMapping
			//
			this.AcceptButton = this.cmdOK;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Window;
			this.CancelButton = this.cmdCancel;
			this.ClientSize = new System.Drawing.Size(424, 341);
			this.Controls.Add(this.cmdCancel);
			this.Controls.Add(this.cmdOK);
			this.Controls.Add(this.dgvMapping);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "DTColumnsMapping";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Map the imported columns";
			((System.ComponentModel.ISupportInitialize)(this.dgvMapping)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

		internal System.Windows.Forms.DataGridView dgvMapping;
		internal System.Windows.Forms.DataGridViewTextBoxColumn colField;
		internal System.Windows.Forms.DataGridViewComboBoxColumn colChoice;
		internal System.Windows.Forms.Button cmdOK;
		internal System.Windows.Forms.Button cmdCancel;
	}
}
