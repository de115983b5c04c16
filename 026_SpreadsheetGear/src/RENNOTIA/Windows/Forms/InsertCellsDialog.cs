/*
 * Lets the user choose how to insert cells at the current selection: shift right, shift down,
 * insert entire rows or insert entire columns. InitEx applies the direction panel's layout once,
 * then ValidateStateEx enables only the options the active range validator allows. OK and Insert
 * pass their sender to ExecuteCommand with true and false respectively. When the sender is one of
 * those buttons, SetEx turns the checked option into an insert command.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Commands;

namespace RENNOTIA.Windows.Forms
{
	internal class InsertCellsDialog : Dialog
	{
		internal InsertCellsDialog(IWorkbookSet workbookSet)
			: base(workbookSet)
		{
			this.InitializeComponent();			
			this.InitializeHighDpi();
		}

		internal override void InitEx()
		{
			// Layout is applied only once per dialog; ValidateStateEx follows it on every call because
			// the options depend on the current range, and the OK and Insert enabled states depend on
			// whether layout has been applied.
			if (!LayoutHelper.IsLayoutApplied(this.tableLayoutPanelDirection))
			{
				LayoutHelper.ApplyLayout(this.tableLayoutPanelDirection);
			}
			ValidateStateEx();
		}

		internal override void SetEx(object sender)
		{
			if (sender == this.buttonOK || sender == this.buttonInsert)
			{
				Command command;
				// The options are tested in order: right, down, then entire row. Any other state,
				// including entire column, falls through to the last branch.
				if (this.radioButtonRight.Checked)
					command = CommandManager.CreateCommandInsert(RangeSelection, InsertShiftDirection.Right);
				else if (this.radioButtonDown.Checked)
					command = CommandManager.CreateCommandInsert(RangeSelection, InsertShiftDirection.Down);
				else if (this.radioButtonEntireRow.Checked)
				{
					// Entire-row and entire-column inserts store the original selection as
					// ReselectRange. The cast assumes the created command is a CommandRange, and
					// the null check skips this when no command was created.
					Command cmd = CommandManager.CreateCommandInsert(RangeSelection.EntireRow);
					if (cmd != null)
						((CommandRange)cmd).ReselectRange = RangeSelection;
					command = cmd;
				}
				else
				{
					Command cmd = CommandManager.CreateCommandInsert(RangeSelection.EntireColumn);
					if (cmd != null)
						((CommandRange)cmd).ReselectRange = RangeSelection;
					command = cmd;
				}
				ExecuteCommand(command);
			}
		}

		internal override void ValidateStateEx()
		{
			RangeValidator validator = ActiveValidator;
			this.radioButtonDown.Enabled = validator.IsInsertDownValid();
			this.radioButtonRight.Enabled = validator.IsInsertRightValid();
			this.radioButtonEntireRow.Enabled = validator.IsInsertEntireRowValid();
			this.radioButtonEntireCol.Enabled = validator.IsInsertEntireColumnValid();
			// Both buttons follow only whether layout has been applied, not which option is
			// checked.
			this.buttonOK.Enabled = this.buttonInsert.Enabled =
				LayoutHelper.IsLayoutApplied(this.tableLayoutPanelDirection);
		}

		void OK_Click(object sender, EventArgs e)
		{
			ExecuteCommand(sender, true);
		}

		void Insert_Click(object sender, EventArgs e)
		{
			ExecuteCommand(sender, false);
		}

		void Close_Click(object sender, EventArgs e)
		{
			Close();
		}

		/// <summary>
		/// Every option click revalidates, so the enabled states track the current range.
		/// </summary>
		void ShiftType_Click(object sender, EventArgs e)
		{
			ValidateStateEx();
		}

		protected override void InitializeHighDpi()
		{

		}

		protected override void Dispose(bool disposing)
		{
			if( disposing && (components != null) )
				components.Dispose();
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code

		private IContainer components = null;
		private TableLayoutPanel tableLayoutPanelMain;
		private RadioButtonEx radioButtonRight;
		private RadioButtonEx radioButtonDown;
		private RadioButtonEx radioButtonEntireRow;
		private RadioButtonEx radioButtonEntireCol;
		private Button buttonClose;
		private Button buttonOK;
		private Button buttonInsert;
		private TableLayoutPanel tableLayoutPanelDirection;
		private LabelSeparatorControl lineLabelDirection;
		private TableLayoutPanel tableLayoutPanelButtons;

		/// <summary>
		/// Shift down starts checked. Location is bound to a saved setting with manual start
		/// position, so the dialog reopens where it was last moved.
		/// </summary>
		private void InitializeComponent()
		{
			this.tableLayoutPanelMain = new TableLayoutPanel();
			this.tableLayoutPanelButtons = new TableLayoutPanel();
			this.buttonClose = new Button();
			this.buttonInsert = new Button();
			this.buttonOK = new Button();
			this.tableLayoutPanelDirection = new TableLayoutPanel();
			this.radioButtonEntireCol = new RadioButtonEx();
			this.radioButtonEntireRow = new RadioButtonEx();
			this.radioButtonDown = new RadioButtonEx();
			this.radioButtonRight = new RadioButtonEx();
			this.lineLabelDirection = new LabelSeparatorControl();
			this.tableLayoutPanelMain.SuspendLayout();
			this.tableLayoutPanelButtons.SuspendLayout();
			this.tableLayoutPanelDirection.SuspendLayout();
			this.SuspendLayout();
			// 
			// tableLayoutPanelMain
			// 
			this.tableLayoutPanelMain.AutoSize = true;
			this.tableLayoutPanelMain.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.tableLayoutPanelMain.ColumnCount = 2;
			this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
			this.tableLayoutPanelMain.ColumnStyles.Add(new ColumnStyle());
			this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelButtons, 1, 0);
			this.tableLayoutPanelMain.Controls.Add(this.tableLayoutPanelDirection, 0, 0);
			this.tableLayoutPanelMain.Location = new System.Drawing.Point(10, 10);
			this.tableLayoutPanelMain.Margin = new Padding(10);
			this.tableLayoutPanelMain.Name = "tableLayoutPanelMain";
			this.tableLayoutPanelMain.RowCount = 1;
			this.tableLayoutPanelMain.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelMain.Size = new System.Drawing.Size(219, 119);
			this.tableLayoutPanelMain.TabIndex = 0;
			// 
			// tableLayoutPanelButtons
			// 
			this.tableLayoutPanelButtons.AutoSize = true;
			this.tableLayoutPanelButtons.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.tableLayoutPanelButtons.ColumnCount = 1;
			this.tableLayoutPanelButtons.ColumnStyles.Add(new ColumnStyle());
			this.tableLayoutPanelButtons.Controls.Add(this.buttonClose, 0, 2);
			this.tableLayoutPanelButtons.Controls.Add(this.buttonInsert, 0, 1);
			this.tableLayoutPanelButtons.Controls.Add(this.buttonOK, 0, 0);
			this.tableLayoutPanelButtons.Location = new System.Drawing.Point(135, 3);
			this.tableLayoutPanelButtons.Name = "tableLayoutPanelButtons";
			this.tableLayoutPanelButtons.RowCount = 3;
			this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelButtons.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelButtons.Size = new System.Drawing.Size(81, 87);
			this.tableLayoutPanelButtons.TabIndex = 3;
			// 
			// buttonClose
			// 
			this.buttonClose.AutoSize = true;
			this.buttonClose.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.buttonClose.DialogResult = DialogResult.Cancel;
			this.buttonClose.Location = new System.Drawing.Point(3, 61);
			this.buttonClose.MinimumSize = new System.Drawing.Size(75, 0);
			this.buttonClose.Name = "buttonClose";
			this.buttonClose.Size = new System.Drawing.Size(75, 23);
			this.buttonClose.TabIndex = 2;
			this.buttonClose.Text = "Close";
			this.buttonClose.UseVisualStyleBackColor = true;
			this.buttonClose.Click += new EventHandler(Close_Click);
			// 
			// buttonInsert
			// 
			this.buttonInsert.AutoSize = true;
			this.buttonInsert.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.buttonInsert.Location = new System.Drawing.Point(3, 32);
			this.buttonInsert.MinimumSize = new System.Drawing.Size(75, 0);
			this.buttonInsert.Name = "buttonInsert";
			this.buttonInsert.Size = new System.Drawing.Size(75, 23);
			this.buttonInsert.TabIndex = 1;
			this.buttonInsert.Text = "I&nsert";
			this.buttonInsert.UseVisualStyleBackColor = true;
			this.buttonInsert.Click += new EventHandler(Insert_Click);
			// 
			// buttonOK
			// 
			this.buttonOK.AutoSize = true;
			this.buttonOK.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.buttonOK.Location = new System.Drawing.Point(3, 3);
			this.buttonOK.MinimumSize = new System.Drawing.Size(75, 0);
			this.buttonOK.Name = "buttonOK";
			this.buttonOK.Size = new System.Drawing.Size(75, 23);
			this.buttonOK.TabIndex = 0;
			this.buttonOK.Text = "OK";
			this.buttonOK.UseVisualStyleBackColor = true;
			this.buttonOK.Click += new EventHandler(OK_Click);
			// 
			// tableLayoutPanelDirection
			// 
			this.tableLayoutPanelDirection.AutoSize = true;
			this.tableLayoutPanelDirection.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.tableLayoutPanelDirection.ColumnCount = 1;
			this.tableLayoutPanelDirection.ColumnStyles.Add(new ColumnStyle());
			this.tableLayoutPanelDirection.Controls.Add(this.radioButtonEntireCol, 0, 4);
			this.tableLayoutPanelDirection.Controls.Add(this.radioButtonEntireRow, 0, 3);
			this.tableLayoutPanelDirection.Controls.Add(this.radioButtonDown, 0, 2);
			this.tableLayoutPanelDirection.Controls.Add(this.radioButtonRight, 0, 1);
			this.tableLayoutPanelDirection.Controls.Add(this.lineLabelDirection, 0, 0);
			this.tableLayoutPanelDirection.Location = new System.Drawing.Point(3, 3);
			this.tableLayoutPanelDirection.Name = "tableLayoutPanelDirection";
			this.tableLayoutPanelDirection.RowCount = 5;
			this.tableLayoutPanelDirection.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelDirection.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelDirection.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelDirection.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelDirection.RowStyles.Add(new RowStyle());
			this.tableLayoutPanelDirection.Size = new System.Drawing.Size(126, 113);
			this.tableLayoutPanelDirection.TabIndex = 2;
			// 
			// radioButtonEntireCol
			// 
			this.radioButtonEntireCol.AutoSize = true;
			this.radioButtonEntireCol.Location = new System.Drawing.Point(3, 93);
			this.radioButtonEntireCol.Name = "radioButtonEntireCol";
			this.radioButtonEntireCol.Size = new System.Drawing.Size(89, 17);
			this.radioButtonEntireCol.TabIndex = 3;
			this.radioButtonEntireCol.Text = "Entire &column";
			this.radioButtonEntireCol.UseVisualStyleBackColor = true;
			this.radioButtonEntireCol.Click += new EventHandler(ShiftType_Click);
			// 
			// radioButtonEntireRow
			// 
			this.radioButtonEntireRow.AutoSize = true;
			this.radioButtonEntireRow.Location = new System.Drawing.Point(3, 70);
			this.radioButtonEntireRow.Name = "radioButtonEntireRow";
			this.radioButtonEntireRow.Size = new System.Drawing.Size(72, 17);
			this.radioButtonEntireRow.TabIndex = 2;
			this.radioButtonEntireRow.Text = "Entire &row";
			this.radioButtonEntireRow.UseVisualStyleBackColor = true;
			this.radioButtonEntireRow.Click += new EventHandler(ShiftType_Click);
			// 
			// radioButtonDown
			// 
			this.radioButtonDown.AutoSize = true;
			this.radioButtonDown.Checked = true;
			this.radioButtonDown.Location = new System.Drawing.Point(3, 47);
			this.radioButtonDown.Name = "radioButtonDown";
			this.radioButtonDown.Size = new System.Drawing.Size(75, 17);
			this.radioButtonDown.TabIndex = 1;
			this.radioButtonDown.TabStop = true;
			this.radioButtonDown.Text = "Shift &down";
			this.radioButtonDown.UseVisualStyleBackColor = true;
			this.radioButtonDown.Click += new EventHandler(ShiftType_Click);
			// 
			// radioButtonRight
			// 
			this.radioButtonRight.AutoSize = true;
			this.radioButtonRight.Location = new System.Drawing.Point(3, 24);
			this.radioButtonRight.Name = "radioButtonRight";
			this.radioButtonRight.Size = new System.Drawing.Size(69, 17);
			this.radioButtonRight.TabIndex = 0;
			this.radioButtonRight.Text = "Shift r&ight";
			this.radioButtonRight.UseVisualStyleBackColor = true;
			this.radioButtonRight.Click += new EventHandler(ShiftType_Click);
			// 
			// lineLabelDirection
			// 
			this.lineLabelDirection.Dock = DockStyle.Top;
			this.lineLabelDirection.Location = new System.Drawing.Point(3, 3);
			this.lineLabelDirection.Name = "lineLabelDirection";
			this.lineLabelDirection.Size = new System.Drawing.Size(120, 15);
			this.lineLabelDirection.TabIndex = 0;
			this.lineLabelDirection.TabStop = false;
			this.lineLabelDirection.Text = "Direction";
			// 
			// InsertCellsDialog
			// 
			this.AcceptButton = this.buttonOK;
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = AutoScaleMode.Font;
			this.AutoSize = true;
			this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			this.CancelButton = this.buttonClose;
			this.ClientSize = new System.Drawing.Size(248, 163);
			this.Controls.Add(this.tableLayoutPanelMain);
			this.DataBindings.Add(new System.Windows.Forms.Binding("Location", global::SpreadsheetGear.Windows.Forms.Properties.Settings.Default, "InsertCellsDialogLocation", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
			this.FormBorderStyle = FormBorderStyle.FixedDialog;
			this.Location = global::SpreadsheetGear.Windows.Forms.Properties.Settings.Default.InsertCellsDialogLocation;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "InsertCellsDialog";
			this.ShowIcon = false;
			this.ShowInTaskbar = false;
			this.StartPosition = FormStartPosition.Manual;
			this.Text = "Insert Cells";			
			this.tableLayoutPanelMain.ResumeLayout(false);
			this.tableLayoutPanelMain.PerformLayout();
			this.tableLayoutPanelButtons.ResumeLayout(false);
			this.tableLayoutPanelButtons.PerformLayout();
			this.tableLayoutPanelDirection.ResumeLayout(false);
			this.tableLayoutPanelDirection.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion
	}
}
