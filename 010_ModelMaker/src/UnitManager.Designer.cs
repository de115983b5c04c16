using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
namespace ModelMaker
{
	[DesignerGenerated()]
	internal partial class UnitManager : global::System.Windows.Forms.Form
	{
		// Form overrides dispose to clean up the component list.
		[DebuggerNonUserCode()]
		protected override void Dispose(bool disposing)
		{
			try
			{
				if (disposing && components is object)
				{
					components.Dispose();
				}
			}
			finally
			{
				base.Dispose(disposing);
			}
		}

		// Required by the Windows Form Designer
		private System.ComponentModel.IContainer components;

		private Button _btnUseForModel;
		private Button _btnCancel;
		private Button _btnDelete;
		private Button _btnDefault;
		private DataGridView UnitsDataGridView;
		private DataGridViewTextBoxColumn NameColumn;
		private DataGridViewComboBoxColumn NumberFormatColumn;
		private DataGridViewCheckBoxColumn RowTotalColumn;
		private DataGridViewCheckBoxColumn DimensionlessColumn;

		// NOTE: The following procedure is required by the Windows Form Designer
		// It can be modified using the Windows Form Designer.  
		// Do not modify it using the code editor.
		[DebuggerStepThrough()]
		private void InitializeComponent()
		{
			var resources = new System.ComponentModel.ComponentResourceManager(typeof(UnitManager));
			_btnUseForModel = new Button();
			_btnUseForModel.Click += new EventHandler(UseForModelPressed);
			_btnCancel = new Button();
			_btnCancel.Click += new EventHandler(CancelPressed);
			_btnDelete = new Button();
			_btnDelete.Click += new EventHandler(DeletePressed);
			_btnDefault = new Button();
			_btnDefault.Click += new EventHandler(btnDefault_Click);
			UnitsDataGridView = new DataGridView();
			NameColumn = new DataGridViewTextBoxColumn();
			NumberFormatColumn = new DataGridViewComboBoxColumn();
			RowTotalColumn = new DataGridViewCheckBoxColumn();
			DimensionlessColumn = new DataGridViewCheckBoxColumn();
			((System.ComponentModel.ISupportInitialize)UnitsDataGridView).BeginInit();
			SuspendLayout();
			// 
			// btnOK
			// 
			_btnUseForModel.Location = new System.Drawing.Point(413, 364);
			_btnUseForModel.Name = "_btnUseForModel";
			_btnUseForModel.Size = new System.Drawing.Size(108, 27);
			_btnUseForModel.TabIndex = 3;
			_btnUseForModel.Text = "OK";
			_btnUseForModel.UseVisualStyleBackColor = true;
			// 
			// btnCancel
			// 
			_btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			_btnCancel.Location = new System.Drawing.Point(527, 364);
			_btnCancel.Name = "_btnCancel";
			_btnCancel.Size = new System.Drawing.Size(108, 27);
			_btnCancel.TabIndex = 4;
			_btnCancel.Text = "Cancel";
			_btnCancel.UseVisualStyleBackColor = true;
			// 
			// btnDelete
			// 
			_btnDelete.Enabled = false;
			_btnDelete.Location = new System.Drawing.Point(126, 363);
			_btnDelete.Name = "_btnDelete";
			_btnDelete.Size = new System.Drawing.Size(108, 27);
			_btnDelete.TabIndex = 2;
			_btnDelete.Text = "Delete selected";
			_btnDelete.UseVisualStyleBackColor = true;
			// 
			// btnDefault
			// 
			_btnDefault.Enabled = false;
			_btnDefault.Location = new System.Drawing.Point(12, 363);
			_btnDefault.Name = "_btnDefault";
			_btnDefault.Size = new System.Drawing.Size(108, 27);
			_btnDefault.TabIndex = 1;
			_btnDefault.Text = "&Make default";
			_btnDefault.UseVisualStyleBackColor = true;
			// 
			// UnitsDataGridView
			// 
			UnitsDataGridView.AllowUserToAddRows = false;
			UnitsDataGridView.AllowUserToDeleteRows = false;
			UnitsDataGridView.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
			UnitsDataGridView.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			UnitsDataGridView.Columns.Add(NameColumn);
			UnitsDataGridView.Columns.Add(NumberFormatColumn);
			UnitsDataGridView.Columns.Add(RowTotalColumn);
			UnitsDataGridView.Columns.Add(DimensionlessColumn);
			UnitsDataGridView.Location = new System.Drawing.Point(12, 12);
			UnitsDataGridView.Name = "UnitsDataGridView";
			UnitsDataGridView.RowHeadersVisible = false;
			UnitsDataGridView.RowHeadersWidth = 51;
			UnitsDataGridView.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			UnitsDataGridView.Size = new System.Drawing.Size(623, 346);
			UnitsDataGridView.TabIndex = 0;
			UnitsDataGridView.CellValidating += new System.Windows.Forms.DataGridViewCellValidatingEventHandler(UnitsDataGridView_CellValidating);
			UnitsDataGridView.EditingControlShowing += new DataGridViewEditingControlShowingEventHandler(UnitsDataGridView_EditingControlShowing);
			// 
			// NameColumn
			// 
			NameColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
			NameColumn.HeaderText = "Name";
			NameColumn.MinimumWidth = 6;
			NameColumn.Name = "NameColumn";
			// 
			// NumberFormatColumn
			// 
			NumberFormatColumn.AutoComplete = false;
			NumberFormatColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells;
			NumberFormatColumn.FlatStyle = FlatStyle.Flat;
			NumberFormatColumn.HeaderText = "Number Format";
			NumberFormatColumn.Items.AddRange(new object[] {"General", "Factor", "Date", "Currency", "Percent"});
			NumberFormatColumn.MinimumWidth = 6;
			NumberFormatColumn.Name = "NumberFormatColumn";
			NumberFormatColumn.SortMode = DataGridViewColumnSortMode.Automatic;
			NumberFormatColumn.Width = 113;
			// 
			// RowTotalColumn
			// 
			RowTotalColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells;
			RowTotalColumn.HeaderText = "Insert Row Total";
			RowTotalColumn.MinimumWidth = 6;
			RowTotalColumn.Name = "RowTotalColumn";
			RowTotalColumn.SortMode = DataGridViewColumnSortMode.Automatic;
			RowTotalColumn.Width = 114;
			// 
			// DimensionlessColumn
			// 
			DimensionlessColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells;
			DimensionlessColumn.HeaderText = "Dimensionless";
			DimensionlessColumn.MinimumWidth = 6;
			DimensionlessColumn.Name = "DimensionlessColumn";
			DimensionlessColumn.SortMode = DataGridViewColumnSortMode.Automatic;
			DimensionlessColumn.Width = 100;
			// 
			// UnitManager
			// 
			AcceptButton = _btnUseForModel;
			AutoScaleDimensions = new System.Drawing.SizeF(6.0f, 13.0f);
			AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			BackColor = System.Drawing.SystemColors.Window;
			CancelButton = _btnCancel;
			ClientSize = new System.Drawing.Size(647, 407);
			Controls.Add(UnitsDataGridView);
			Controls.Add(_btnDefault);
			Controls.Add(_btnDelete);
			Controls.Add(_btnCancel);
			Controls.Add(_btnUseForModel);
			FormBorderStyle = FormBorderStyle.FixedSingle;
			Icon = (Icon)resources.GetObject("$this.Icon");
			MaximizeBox = false;
			MinimizeBox = false;
			Name = "UnitManager";
			StartPosition = FormStartPosition.CenterScreen;
			Text = "Unit Manager (default units in bold)";
			((System.ComponentModel.ISupportInitialize)UnitsDataGridView).EndInit();
			ResumeLayout(false);
		}

		internal Button btnOK
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _btnUseForModel;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_btnUseForModel is object)
				{
					_btnUseForModel.Click -= UseForModelPressed;
				}

				_btnUseForModel = value;
				if (_btnUseForModel is object)
				{
					_btnUseForModel.Click += UseForModelPressed;
				}
			}
		}

		internal Button btnCancel
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _btnCancel;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_btnCancel is object)
				{
					_btnCancel.Click -= CancelPressed;
				}

				_btnCancel = value;
				if (_btnCancel is object)
				{
					_btnCancel.Click += CancelPressed;
				}
			}
		}

		internal Button btnDelete
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _btnDelete;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_btnDelete is object)
				{
					_btnDelete.Click -= DeletePressed;
				}

				_btnDelete = value;
				if (_btnDelete is object)
				{
					_btnDelete.Click += DeletePressed;
				}
			}
		}

		internal Button btnDefault
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return _btnDefault;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				if (_btnDefault is object)
				{
					_btnDefault.Click -= btnDefault_Click;
				}

				_btnDefault = value;
				if (_btnDefault is object)
				{
					_btnDefault.Click += btnDefault_Click;
				}
			}
		}
	}
}
