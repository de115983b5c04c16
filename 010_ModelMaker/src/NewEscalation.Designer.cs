using System;

#pragma warning disable CS0108
namespace ModelMaker
{
sealed partial class NewEscalation :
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NewEscalation));
			this._btnCancel = new System.Windows.Forms.Button();
			this._btnCancel.Click += new System.EventHandler(btnCancel_Click);
			this._btnAddFlag = new System.Windows.Forms.Button();
			this._btnAddFlag.Click += new System.EventHandler(btnAddFlag_Click);
			this.Label1 = new System.Windows.Forms.Label();
			this.txtName = new System.Windows.Forms.TextBox();
			this.GroupBox1 = new System.Windows.Forms.GroupBox();
			this.rdoSmooth = new System.Windows.Forms.RadioButton();
			this.rdoSemiAnnual = new System.Windows.Forms.RadioButton();
			this.rdoYear = new System.Windows.Forms.RadioButton();
			this.rdoQuarters = new System.Windows.Forms.RadioButton();
			this.rdoMonth = new System.Windows.Forms.RadioButton();
			this.GroupBox2 = new System.Windows.Forms.GroupBox();
			this.rdoSwitchPeriod = new System.Windows.Forms.RadioButton();
			this.rdoStartPeriod = new System.Windows.Forms.RadioButton();
			this.rdoMidPeriod = new System.Windows.Forms.RadioButton();
			this.GroupBox1.SuspendLayout();
			this.GroupBox2.SuspendLayout();
			this.SuspendLayout();
			//
			//btnCancel
			//
			this._btnCancel.DialogResult = global::System.Windows.Forms.DialogResult.Cancel;
			this._btnCancel.Location = new System.Drawing.Point(423, 246);
			this._btnCancel.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this._btnCancel.Name = "_btnCancel";
			this._btnCancel.Size = new System.Drawing.Size(105, 33);
			this._btnCancel.TabIndex = 17;
			this._btnCancel.Text = "Cancel";
			this._btnCancel.UseVisualStyleBackColor = true;
			//
			//btnAddFlag
			//
			this._btnAddFlag.Location = new System.Drawing.Point(306, 246);
			this._btnAddFlag.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this._btnAddFlag.Name = "_btnAddFlag";
			this._btnAddFlag.Size = new System.Drawing.Size(105, 33);
			this._btnAddFlag.TabIndex = 16;
			this._btnAddFlag.Text = "Add";
			this._btnAddFlag.UseVisualStyleBackColor = true;
			//
			//Label1
			//
			this.Label1.AutoSize = true;
			this.Label1.Location = new System.Drawing.Point(23, 21);
			this.Label1.Name = "Label1";
			this.Label1.Size = new System.Drawing.Size(45, 17);
			this.Label1.TabIndex = 12;
			this.Label1.Text = "Name";
			//
			//txtName
			//
			this.txtName.Location = new System.Drawing.Point(81, 20);
			this.txtName.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.txtName.Name = "txtName";
			this.txtName.Size = new System.Drawing.Size(447, 22);
			this.txtName.TabIndex = 14;
			//
			//GroupBox1
			//
			this.GroupBox1.Controls.Add(this.rdoSmooth);
			this.GroupBox1.Controls.Add(this.rdoSemiAnnual);
			this.GroupBox1.Controls.Add(this.rdoYear);
			this.GroupBox1.Controls.Add(this.rdoQuarters);
			this.GroupBox1.Controls.Add(this.rdoMonth);
			this.GroupBox1.Location = new System.Drawing.Point(28, 63);
			this.GroupBox1.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.GroupBox1.Name = "GroupBox1";
			this.GroupBox1.Padding = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.GroupBox1.Size = new System.Drawing.Size(261, 164);
			this.GroupBox1.TabIndex = 20;
			this.GroupBox1.TabStop = false;
			this.GroupBox1.Text = "Escalate every:";
			//
			//rdoSmooth
			//
			this.rdoSmooth.AutoSize = true;
			this.rdoSmooth.Checked = true;
			this.rdoSmooth.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25f, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, 0);
			this.rdoSmooth.Location = new System.Drawing.Point(11, 128);
			this.rdoSmooth.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoSmooth.Name = "rdoSmooth";
			this.rdoSmooth.Size = new System.Drawing.Size(170, 21);
			this.rdoSmooth.TabIndex = 8;
			this.rdoSmooth.TabStop = true;
			this.rdoSmooth.Text = "Smooth (every period)";
			this.rdoSmooth.UseVisualStyleBackColor = true;
			//
			//rdoSemiAnnual
			//
			this.rdoSemiAnnual.AutoSize = true;
			this.rdoSemiAnnual.Location = new System.Drawing.Point(11, 77);
			this.rdoSemiAnnual.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoSemiAnnual.Name = "rdoSemiAnnual";
			this.rdoSemiAnnual.Size = new System.Drawing.Size(86, 21);
			this.rdoSemiAnnual.TabIndex = 7;
			this.rdoSemiAnnual.Text = "Half year";
			this.rdoSemiAnnual.UseVisualStyleBackColor = true;
			//
			//rdoYear
			//
			this.rdoYear.AutoSize = true;
			this.rdoYear.Location = new System.Drawing.Point(11, 102);
			this.rdoYear.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoYear.Name = "rdoYear";
			this.rdoYear.Size = new System.Drawing.Size(59, 21);
			this.rdoYear.TabIndex = 6;
			this.rdoYear.Text = "Year";
			this.rdoYear.UseVisualStyleBackColor = true;
			//
			//rdoQuarters
			//
			this.rdoQuarters.AutoSize = true;
			this.rdoQuarters.Location = new System.Drawing.Point(11, 51);
			this.rdoQuarters.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoQuarters.Name = "rdoQuarters";
			this.rdoQuarters.Size = new System.Drawing.Size(78, 21);
			this.rdoQuarters.TabIndex = 5;
			this.rdoQuarters.Text = "Quarter";
			this.rdoQuarters.UseVisualStyleBackColor = true;
			//
			//rdoMonth
			//
			this.rdoMonth.AutoSize = true;
			this.rdoMonth.Location = new System.Drawing.Point(11, 25);
			this.rdoMonth.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoMonth.Name = "rdoMonth";
			this.rdoMonth.Size = new System.Drawing.Size(68, 21);
			this.rdoMonth.TabIndex = 1;
			this.rdoMonth.Text = "Month";
			this.rdoMonth.UseVisualStyleBackColor = true;
			//
			//GroupBox2
			//
			this.GroupBox2.Controls.Add(this.rdoSwitchPeriod);
			this.GroupBox2.Controls.Add(this.rdoStartPeriod);
			this.GroupBox2.Controls.Add(this.rdoMidPeriod);
			this.GroupBox2.Location = new System.Drawing.Point(315, 67);
			this.GroupBox2.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.GroupBox2.Name = "GroupBox2";
			this.GroupBox2.Padding = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.GroupBox2.Size = new System.Drawing.Size(213, 160);
			this.GroupBox2.TabIndex = 21;
			this.GroupBox2.TabStop = false;
			this.GroupBox2.Text = "Index calculated:";
			//
			//rdoSwitchPeriod
			//
			this.rdoSwitchPeriod.AutoSize = true;
			this.rdoSwitchPeriod.Checked = true;
			this.rdoSwitchPeriod.Location = new System.Drawing.Point(8, 73);
			this.rdoSwitchPeriod.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoSwitchPeriod.Name = "rdoSwitchPeriod";
			this.rdoSwitchPeriod.Size = new System.Drawing.Size(101, 21);
			this.rdoSwitchPeriod.TabIndex = 7;
			this.rdoSwitchPeriod.TabStop = true;
			this.rdoSwitchPeriod.Text = "Allow either";
			this.rdoSwitchPeriod.UseVisualStyleBackColor = true;
			//
			//rdoStartPeriod
			//
			this.rdoStartPeriod.AutoSize = true;
			this.rdoStartPeriod.Location = new System.Drawing.Point(8, 47);
			this.rdoStartPeriod.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoStartPeriod.Name = "rdoStartPeriod";
			this.rdoStartPeriod.Size = new System.Drawing.Size(103, 21);
			this.rdoStartPeriod.TabIndex = 5;
			this.rdoStartPeriod.Text = "Start period";
			this.rdoStartPeriod.UseVisualStyleBackColor = true;
			//
			//rdoMidPeriod
			//
			this.rdoMidPeriod.AutoSize = true;
			this.rdoMidPeriod.Location = new System.Drawing.Point(8, 21);
			this.rdoMidPeriod.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
			this.rdoMidPeriod.Name = "rdoMidPeriod";
			this.rdoMidPeriod.Size = new System.Drawing.Size(95, 21);
			this.rdoMidPeriod.TabIndex = 1;
			this.rdoMidPeriod.Text = "Mid period";
			this.rdoMidPeriod.UseVisualStyleBackColor = true;
			//
			//NewEscalation
			//
			this.AcceptButton = this._btnAddFlag;
			this.AutoScaleDimensions = new System.Drawing.SizeF(8.0f, 16.0f);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Window;
			this.CancelButton = this._btnCancel;
			this.ClientSize = new System.Drawing.Size(561, 295);
			this.Controls.Add(this.GroupBox2);
			this.Controls.Add(this.GroupBox1);
			this.Controls.Add(this._btnCancel);
			this.Controls.Add(this._btnAddFlag);
			this.Controls.Add(this.Label1);
			this.Controls.Add(this.txtName);
			this.FormBorderStyle = global::System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = (System.Drawing.Icon) (resources.GetObject("$this.Icon"));
			this.Margin = new System.Windows.Forms.Padding(4);
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "NewEscalation";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "New Escalation or Index";
			this.GroupBox1.ResumeLayout(false);
			this.GroupBox1.PerformLayout();
			this.GroupBox2.ResumeLayout(false);
			this.GroupBox2.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();
	}

	private global::System.Windows.Forms.Button _btnCancel;
	internal global::System.Windows.Forms.Button btnCancel
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		get
		{
			return _btnCancel;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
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
	private global::System.Windows.Forms.Button _btnAddFlag;
	internal global::System.Windows.Forms.Button btnAddFlag
	{
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		get
		{
			return _btnAddFlag;
		}
		[System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
		set
		{
			if (_btnAddFlag != null)
			{
				_btnAddFlag.Click -= btnAddFlag_Click;
			}
			_btnAddFlag = value;
			if (_btnAddFlag != null)
			{
				_btnAddFlag.Click += btnAddFlag_Click;
			}
		}
	}
	internal global::System.Windows.Forms.Label Label1;
	internal global::System.Windows.Forms.TextBox txtName;
	internal global::System.Windows.Forms.GroupBox GroupBox1;
	internal global::System.Windows.Forms.RadioButton rdoSemiAnnual;
	internal global::System.Windows.Forms.RadioButton rdoYear;
	internal global::System.Windows.Forms.RadioButton rdoQuarters;
	internal global::System.Windows.Forms.RadioButton rdoMonth;
	internal global::System.Windows.Forms.RadioButton rdoSmooth;
	internal global::System.Windows.Forms.GroupBox GroupBox2;
	internal global::System.Windows.Forms.RadioButton rdoSwitchPeriod;
	internal global::System.Windows.Forms.RadioButton rdoStartPeriod;
	internal global::System.Windows.Forms.RadioButton rdoMidPeriod;
}
}
