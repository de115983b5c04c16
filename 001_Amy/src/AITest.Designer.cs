namespace Amy
{
	partial class AITest
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		[System.Diagnostics.DebuggerNonUserCode]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && (components != null))
				{
					components.Dispose();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		[System.Diagnostics.DebuggerStepThrough]
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
			System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(AITest));
			this.btnSubmit = new System.Windows.Forms.Button();
			this.txtMessage = new System.Windows.Forms.TextBox();
			this.grdConversation = new System.Windows.Forms.DataGridView();
			this.Author = new System.Windows.Forms.DataGridViewImageColumn();
			this.Message = new System.Windows.Forms.DataGridViewTextBoxColumn();
			this.contextMenuAddFormulas = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.mnuCopyText = new System.Windows.Forms.ToolStripMenuItem();
			this.mnuCopyFormulas = new System.Windows.Forms.ToolStripMenuItem();
			this.exportTranscriptToFileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
			this.btnUpload = new System.Windows.Forms.Button();
			this.btnUpload1 = new System.Windows.Forms.Button();
			this.btnMic = new System.Windows.Forms.Button();
			this.btnDrillDown = new System.Windows.Forms.Button();
			this.btnDebug = new System.Windows.Forms.Button();
			((System.ComponentModel.ISupportInitialize)(this.grdConversation)).BeginInit();
			this.contextMenuAddFormulas.SuspendLayout();
			this.SuspendLayout();
			// 
			// btnSubmit
			// 
			this.btnSubmit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnSubmit.Location = new System.Drawing.Point(626, 784);
			this.btnSubmit.Margin = new System.Windows.Forms.Padding(2);
			this.btnSubmit.Name = "btnSubmit";
			this.btnSubmit.Size = new System.Drawing.Size(90, 27);
			this.btnSubmit.TabIndex = 2;
			this.btnSubmit.Text = "&Say";
			this.btnSubmit.UseVisualStyleBackColor = true;
			this.btnSubmit.Click += new System.EventHandler(this.btnSubmit_Click);
			// 
			// txtMessage
			// 
			this.txtMessage.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.txtMessage.HideSelection = false;
			this.txtMessage.Location = new System.Drawing.Point(11, 784);
			this.txtMessage.Margin = new System.Windows.Forms.Padding(2);
			this.txtMessage.Multiline = true;
			this.txtMessage.Name = "txtMessage";
			this.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.txtMessage.Size = new System.Drawing.Size(513, 79);
			this.txtMessage.TabIndex = 1;
			// 
			// grdConversation
			// 
			this.grdConversation.AllowUserToAddRows = false;
			this.grdConversation.AllowUserToDeleteRows = false;
			this.grdConversation.AllowUserToResizeColumns = false;
			this.grdConversation.AllowUserToResizeRows = false;
			dataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
			this.grdConversation.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle1;
			this.grdConversation.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
			this.grdConversation.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
			this.grdConversation.BackgroundColor = System.Drawing.SystemColors.Window;
			this.grdConversation.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
			this.grdConversation.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
			this.grdConversation.ColumnHeadersHeight = 29;
			this.grdConversation.ColumnHeadersVisible = false;
			this.grdConversation.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Author,
            this.Message});
			this.grdConversation.Location = new System.Drawing.Point(10, 2);
			this.grdConversation.Name = "grdConversation";
			this.grdConversation.ReadOnly = true;
			this.grdConversation.RowHeadersVisible = false;
			this.grdConversation.RowHeadersWidth = 51;
			this.grdConversation.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			this.grdConversation.Size = new System.Drawing.Size(706, 767);
			this.grdConversation.TabIndex = 0;
			// 
			// Author
			// 
			this.Author.HeaderText = "Author";
			this.Author.MinimumWidth = 64;
			this.Author.Name = "Author";
			this.Author.ReadOnly = true;
			this.Author.Width = 64;
			// 
			// Message
			// 
			this.Message.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
			this.Message.ContextMenuStrip = this.contextMenuAddFormulas;
			dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
			dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
			this.Message.DefaultCellStyle = dataGridViewCellStyle2;
			this.Message.HeaderText = "Message";
			this.Message.MinimumWidth = 6;
			this.Message.Name = "Message";
			this.Message.ReadOnly = true;
			this.Message.Resizable = System.Windows.Forms.DataGridViewTriState.False;
			this.Message.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
			// 
			// contextMenuAddFormulas
			// 
			this.contextMenuAddFormulas.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuCopyText,
            this.mnuCopyFormulas,
            this.exportTranscriptToFileToolStripMenuItem});
			this.contextMenuAddFormulas.Name = "contextMenuAddFormulas";
			this.contextMenuAddFormulas.Size = new System.Drawing.Size(202, 92);
			// 
			// mnuCopyText
			// 
			this.mnuCopyText.Name = "mnuCopyText";
			this.mnuCopyText.Size = new System.Drawing.Size(201, 22);
			this.mnuCopyText.Text = "Copy text";
			this.mnuCopyText.Click += new System.EventHandler(this.mnuCopyText_Click);
			// 
			// mnuCopyFormulas
			// 
			this.mnuCopyFormulas.Name = "mnuCopyFormulas";
			this.mnuCopyFormulas.Size = new System.Drawing.Size(201, 22);
			this.mnuCopyFormulas.Text = "Send formulas to model";
			this.mnuCopyFormulas.Click += new System.EventHandler(this.mnuCopyFormulas_Click);
			// 
			// exportTranscriptToFileToolStripMenuItem
			// 
			this.exportTranscriptToFileToolStripMenuItem.Name = "exportTranscriptToFileToolStripMenuItem";
			this.exportTranscriptToFileToolStripMenuItem.Size = new System.Drawing.Size(201, 22);
			this.exportTranscriptToFileToolStripMenuItem.Text = "Export transcript to file";
			this.exportTranscriptToFileToolStripMenuItem.Click += new System.EventHandler(this.exportTranscriptToFileToolStripMenuItem_Click);
			// 
			// btnUpload
			// 
			this.btnUpload.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnUpload.BackColor = System.Drawing.SystemColors.Window;
			this.btnUpload.Location = new System.Drawing.Point(638, 750);
			this.btnUpload.Margin = new System.Windows.Forms.Padding(2);
			this.btnUpload.Name = "btnUpload";
			this.btnUpload.Size = new System.Drawing.Size(79, 27);
			this.btnUpload.TabIndex = 15;
			this.btnUpload.Text = "&Upload";
			this.btnUpload.UseVisualStyleBackColor = true;
			// 
			// btnUpload1
			// 
			this.btnUpload1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnUpload1.Location = new System.Drawing.Point(627, 815);
			this.btnUpload1.Margin = new System.Windows.Forms.Padding(2);
			this.btnUpload1.Name = "btnUpload1";
			this.btnUpload1.Size = new System.Drawing.Size(90, 27);
			this.btnUpload1.TabIndex = 3;
			this.btnUpload1.Text = "Up&load";
			this.btnUpload1.UseVisualStyleBackColor = true;
			this.btnUpload1.Click += new System.EventHandler(this.btnUpload1_Click);
			// 
			// btnMic
			// 
			this.btnMic.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnMic.Location = new System.Drawing.Point(528, 784);
			this.btnMic.Margin = new System.Windows.Forms.Padding(2);
			this.btnMic.Name = "btnMic";
			this.btnMic.Size = new System.Drawing.Size(55, 27);
			this.btnMic.TabIndex = 4;
			this.btnMic.TabStop = false;
			this.btnMic.Text = "&Mic off";
			this.btnMic.UseVisualStyleBackColor = true;
			this.btnMic.Click += new System.EventHandler(this.btnMic_Click);
			// 
			// btnDrillDown
			// 
			this.btnDrillDown.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnDrillDown.Location = new System.Drawing.Point(626, 846);
			this.btnDrillDown.Margin = new System.Windows.Forms.Padding(2);
			this.btnDrillDown.Name = "btnDrillDown";
			this.btnDrillDown.Size = new System.Drawing.Size(90, 27);
			this.btnDrillDown.TabIndex = 5;
			this.btnDrillDown.Text = "&Drill down";
			this.btnDrillDown.UseVisualStyleBackColor = true;
			this.btnDrillDown.Click += new System.EventHandler(this.btnDrillDown_Click);
			// 
			// btnDebug
			// 
			this.btnDebug.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btnDebug.Location = new System.Drawing.Point(532, 846);
			this.btnDebug.Margin = new System.Windows.Forms.Padding(2);
			this.btnDebug.Name = "btnDebug";
			this.btnDebug.Size = new System.Drawing.Size(90, 27);
			this.btnDebug.TabIndex = 6;
			this.btnDebug.Text = "De&bug";
			this.btnDebug.UseVisualStyleBackColor = true;
			this.btnDebug.Click += new System.EventHandler(this.btnDebug_Click);
			// 
			// AITest
			// 
			this.AcceptButton = this.btnSubmit;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Window;
			this.ClientSize = new System.Drawing.Size(728, 874);
			this.Controls.Add(this.btnDebug);
			this.Controls.Add(this.btnDrillDown);
			this.Controls.Add(this.btnMic);
			this.Controls.Add(this.btnUpload1);
			this.Controls.Add(this.txtMessage);
			this.Controls.Add(this.btnSubmit);
			this.Controls.Add(this.grdConversation);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Margin = new System.Windows.Forms.Padding(2);
			this.MinimumSize = new System.Drawing.Size(256, 256);
			this.Name = "AITest";
			this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Test AI";
			this.Load += new System.EventHandler(this.AITEst_Load);
			((System.ComponentModel.ISupportInitialize)(this.grdConversation)).EndInit();
			this.contextMenuAddFormulas.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private System.Windows.Forms.Button btnSubmit;
		internal System.Windows.Forms.TextBox txtMessage;
		private System.Windows.Forms.DataGridView grdConversation;
		private System.Windows.Forms.Button btnUpload;
		private System.Windows.Forms.Button btnUpload1;
		private System.Windows.Forms.DataGridViewImageColumn Author;
		private System.Windows.Forms.DataGridViewTextBoxColumn Message;
		private System.Windows.Forms.ContextMenuStrip contextMenuAddFormulas;
		private System.Windows.Forms.ToolStripMenuItem mnuCopyText;
		private System.Windows.Forms.ToolStripMenuItem mnuCopyFormulas;
		private System.Windows.Forms.Button btnMic;
		private System.Windows.Forms.ToolStripMenuItem exportTranscriptToFileToolStripMenuItem;
		private System.Windows.Forms.Button btnDrillDown;
		private System.Windows.Forms.Button btnDebug;
	}
}
