#pragma warning disable CS0108
namespace ModelMaker
{
sealed partial class MergeFormChoice :
	global::System.Windows.Forms.Form
{

	//Form overrides dispose to clean up the component list.
	[global::System.Diagnostics.DebuggerNonUserCode()]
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

	//Required by the Windows Form Designer
	private global::System.ComponentModel.IContainer components;

	//NOTE: The following procedure is required by the Windows Form Designer
	//It can be modified using the Windows Form Designer.  
	//Do not modify it using the code editor.
	[global::System.Diagnostics.DebuggerStepThrough()]
	private void InitializeComponent()
	{
			global::System.ComponentModel.ComponentResourceManager resources = new global::System.ComponentModel.ComponentResourceManager(typeof(MergeFormChoice));
			this._cmdOK = new global::System.Windows.Forms.Button();
			this._cmdOK.Click += new global::System.EventHandler(cmdOK_Click);
			this._cmdCancel = new global::System.Windows.Forms.Button();
			this._cmdCancel.Click += new global::System.EventHandler(cmdCancel_Click);
			this._ComboBox1 = new global::System.Windows.Forms.ComboBox();
			this._ComboBox1.TextChanged += new global::System.EventHandler(cmbVarToMergeWith_TextChanged);
			this._rdoAll = new global::System.Windows.Forms.RadioButton();
			this._rdoAll.CheckedChanged += new global::System.EventHandler(rdoBoth_CheckedChanged);
			this._rdoPlaceholdersOnly = new global::System.Windows.Forms.RadioButton();
			this._rdoPlaceholdersOnly.CheckedChanged += new global::System.EventHandler(rdoPlaceholdersOnly_CheckedChanged);
			this.GroupBox1 = new global::System.Windows.Forms.GroupBox();
			this.GroupBox1.SuspendLayout();
			this.SuspendLayout();
			//
			//cmdOK
			//
			this._cmdOK.Anchor = (global::System.Windows.Forms.AnchorStyles)(global::System.Windows.Forms.AnchorStyles.Bottom | global::System.Windows.Forms.AnchorStyles.Right);
			this._cmdOK.Location = new global::System.Drawing.Point(902, 246);
			this._cmdOK.Margin = new global::System.Windows.Forms.Padding(2, 2, 2, 2);
			this._cmdOK.Name = "_cmdOK";
			this._cmdOK.Size = new global::System.Drawing.Size(79, 27);
			this._cmdOK.TabIndex = 0;
			this._cmdOK.Text = "OK";
			this._cmdOK.UseVisualStyleBackColor = true;
			//
			//cmdCancel
			//
			this._cmdCancel.Anchor = (global::System.Windows.Forms.AnchorStyles)(global::System.Windows.Forms.AnchorStyles.Bottom | global::System.Windows.Forms.AnchorStyles.Right);
			this._cmdCancel.DialogResult = global::System.Windows.Forms.DialogResult.Cancel;
			this._cmdCancel.Location = new global::System.Drawing.Point(989, 246);
			this._cmdCancel.Margin = new global::System.Windows.Forms.Padding(2, 2, 2, 2);
			this._cmdCancel.Name = "_cmdCancel";
			this._cmdCancel.Size = new global::System.Drawing.Size(79, 27);
			this._cmdCancel.TabIndex = 1;
			this._cmdCancel.Text = "Cancel";
			this._cmdCancel.UseVisualStyleBackColor = true;
			//
			//ComboBox1
			//
			this._ComboBox1.Anchor = (global::System.Windows.Forms.AnchorStyles)(global::System.Windows.Forms.AnchorStyles.Top | global::System.Windows.Forms.AnchorStyles.Bottom | global::System.Windows.Forms.AnchorStyles.Left | global::System.Windows.Forms.AnchorStyles.Right);
			this._ComboBox1.DropDownStyle = global::System.Windows.Forms.ComboBoxStyle.Simple;
			this._ComboBox1.FormattingEnabled = true;
			this._ComboBox1.Location = new global::System.Drawing.Point(139, 9);
			this._ComboBox1.Margin = new global::System.Windows.Forms.Padding(2, 2, 2, 2);
			this._ComboBox1.Name = "_ComboBox1";
			this._ComboBox1.Size = new global::System.Drawing.Size(930, 231);
			this._ComboBox1.TabIndex = 2;
			//
			//rdoAll
			//
			this._rdoAll.AutoSize = true;
			this._rdoAll.Location = new global::System.Drawing.Point(6, 42);
			this._rdoAll.Name = "_rdoAll";
			this._rdoAll.Size = new global::System.Drawing.Size(75, 17);
			this._rdoAll.TabIndex = 5;
			this._rdoAll.TabStop = true;
			this._rdoAll.Text = "Everything";
			this._rdoAll.UseVisualStyleBackColor = true;
			//
			//rdoPlaceholdersOnly
			//
			this._rdoPlaceholdersOnly.AutoSize = true;
			this._rdoPlaceholdersOnly.Location = new global::System.Drawing.Point(6, 19);
			this._rdoPlaceholdersOnly.Name = "_rdoPlaceholdersOnly";
			this._rdoPlaceholdersOnly.Size = new global::System.Drawing.Size(108, 17);
			this._rdoPlaceholdersOnly.TabIndex = 6;
			this._rdoPlaceholdersOnly.TabStop = true;
			this._rdoPlaceholdersOnly.Text = "Placeholders only";
			this._rdoPlaceholdersOnly.UseVisualStyleBackColor = true;
			//
			//GroupBox1
			//
			this.GroupBox1.Anchor = (global::System.Windows.Forms.AnchorStyles)global::System.Windows.Forms.AnchorStyles.Top | global::System.Windows.Forms.AnchorStyles.Right;
			this.GroupBox1.Controls.Add(this._rdoPlaceholdersOnly);
			this.GroupBox1.Controls.Add(this._rdoAll);
			this.GroupBox1.Location = new global::System.Drawing.Point(6, 12);
			this.GroupBox1.Name = "GroupBox1";
			this.GroupBox1.Size = new global::System.Drawing.Size(128, 76);
			this.GroupBox1.TabIndex = 7;
			this.GroupBox1.TabStop = false;
			this.GroupBox1.Text = "Show";
			//
			//MergeFormChoice
			//
			this.AcceptButton = this._cmdOK;
			this.AutoScaleDimensions = new global::System.Drawing.SizeF(6.0f, 13.0f);
			this.AutoScaleMode = global::System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = global::System.Drawing.SystemColors.Window;
			this.CancelButton = this._cmdCancel;
			this.ClientSize = new global::System.Drawing.Size(1093, 284);
			this.Controls.Add(this.GroupBox1);
			this.Controls.Add(this._ComboBox1);
			this.Controls.Add(this._cmdCancel);
			this.Controls.Add(this._cmdOK);
			this.FormBorderStyle = global::System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = (global::System.Drawing.Icon)resources.GetObject("$this.Icon");
			this.Margin = new global::System.Windows.Forms.Padding(2, 2, 2, 2);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.MinimumSize = new global::System.Drawing.Size(320, 223);
			this.Name = "MergeFormChoice";
			this.StartPosition = global::System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Choose the variable to merge";
			this.Activated += new global::System.EventHandler(MergeFormChoice_Activated);
			this.GroupBox1.ResumeLayout(false);
			this.GroupBox1.PerformLayout();
			this.ResumeLayout(false);
	}

	private global::System.Windows.Forms.Button _cmdOK;
	internal global::System.Windows.Forms.Button cmdOK
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		get
		{
			return _cmdOK;
		}
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		set
		{
			if (_cmdOK != null)
			{
				_cmdOK.Click -= cmdOK_Click;
			}
			_cmdOK = value;
			if (_cmdOK != null)
			{
				_cmdOK.Click += cmdOK_Click;
			}
		}
	}
	private global::System.Windows.Forms.Button _cmdCancel;
	internal global::System.Windows.Forms.Button cmdCancel
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		get
		{
			return _cmdCancel;
		}
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		set
		{
			if (_cmdCancel != null)
			{
				_cmdCancel.Click -= cmdCancel_Click;
			}
			_cmdCancel = value;
			if (_cmdCancel != null)
			{
				_cmdCancel.Click += cmdCancel_Click;
			}
		}
	}
	private global::System.Windows.Forms.ComboBox _ComboBox1;
	internal global::System.Windows.Forms.ComboBox ComboBox1
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		get
		{
			return _ComboBox1;
		}
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		set
		{
			if (_ComboBox1 != null)
			{
				_ComboBox1.TextChanged -= cmbVarToMergeWith_TextChanged;
			}
			_ComboBox1 = value;
			if (_ComboBox1 != null)
			{
				_ComboBox1.TextChanged += cmbVarToMergeWith_TextChanged;
			}
		}
	}
	private global::System.Windows.Forms.RadioButton _rdoAll;
	internal global::System.Windows.Forms.RadioButton rdoAll
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		get
		{
			return _rdoAll;
		}
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		set
		{
			if (_rdoAll != null)
			{
				_rdoAll.CheckedChanged -= rdoBoth_CheckedChanged;
			}
			_rdoAll = value;
			if (_rdoAll != null)
			{
				_rdoAll.CheckedChanged += rdoBoth_CheckedChanged;
			}
		}
	}
	private global::System.Windows.Forms.RadioButton _rdoPlaceholdersOnly;
	internal global::System.Windows.Forms.RadioButton rdoPlaceholdersOnly
	{
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		get
		{
			return _rdoPlaceholdersOnly;
		}
		[global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		set
		{
			if (_rdoPlaceholdersOnly != null)
			{
				_rdoPlaceholdersOnly.CheckedChanged -= rdoPlaceholdersOnly_CheckedChanged;
			}
			_rdoPlaceholdersOnly = value;
			if (_rdoPlaceholdersOnly != null)
			{
				_rdoPlaceholdersOnly.CheckedChanged += rdoPlaceholdersOnly_CheckedChanged;
			}
		}
	}
	internal global::System.Windows.Forms.GroupBox GroupBox1;
}
}
