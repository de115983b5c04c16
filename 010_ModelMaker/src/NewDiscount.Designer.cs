namespace ModelMaker
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    partial class NewDiscount : global::System.Windows.Forms.Form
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
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(NewDiscount));
            this.txtName = new global::System.Windows.Forms.TextBox();
            this._btnCancel = new global::System.Windows.Forms.Button();
            this._btnAddFlag = new global::System.Windows.Forms.Button();
            this.rdoEndPeriod = new global::System.Windows.Forms.RadioButton();
            this.rdoStartPeriod = new global::System.Windows.Forms.RadioButton();
            this.rdoMidPeriod = new global::System.Windows.Forms.RadioButton();
            this.Label1 = new global::System.Windows.Forms.Label();
            this.label2 = new global::System.Windows.Forms.Label();
            this.SuspendLayout();
            this.txtName.Location = new global::System.Drawing.Point(108, 22);
            this.txtName.Margin = new global::System.Windows.Forms.Padding(3, 2, 3, 2);
            this.txtName.Name = "txtName";
            this.txtName.Size = new global::System.Drawing.Size(325, 22);
            this.txtName.TabIndex = 23;
            // 
            // _btnCancel
            // 
            this._btnCancel.DialogResult = global::System.Windows.Forms.DialogResult.Cancel;
            this._btnCancel.Location = new global::System.Drawing.Point(332, 156);
            this._btnCancel.Margin = new global::System.Windows.Forms.Padding(3, 2, 3, 2);
            this._btnCancel.Name = "_btnCancel";
            this._btnCancel.Size = new global::System.Drawing.Size(105, 33);
            this._btnCancel.TabIndex = 27;
            this._btnCancel.Text = "Cancel";
            this._btnCancel.UseVisualStyleBackColor = true;
            this._btnCancel.Click += new global::System.EventHandler(this.btnCancel_Click);
            // 
            // _btnAddFlag
            // 
            this._btnAddFlag.Location = new global::System.Drawing.Point(215, 156);
            this._btnAddFlag.Margin = new global::System.Windows.Forms.Padding(3, 2, 3, 2);
            this._btnAddFlag.Name = "_btnAddFlag";
            this._btnAddFlag.Size = new global::System.Drawing.Size(105, 33);
            this._btnAddFlag.TabIndex = 26;
            this._btnAddFlag.Text = "&Add";
            this._btnAddFlag.UseVisualStyleBackColor = true;
            this._btnAddFlag.Click += new global::System.EventHandler(this.btnAddFlag_Click);
            // 
            // rdoEndPeriod
            // 
            this.rdoEndPeriod.AutoSize = true;
            this.rdoEndPeriod.Checked = true;
            this.rdoEndPeriod.Location = new global::System.Drawing.Point(108, 112);
            this.rdoEndPeriod.Margin = new global::System.Windows.Forms.Padding(3, 2, 3, 2);
            this.rdoEndPeriod.Name = "rdoEndPeriod";
            this.rdoEndPeriod.Size = new global::System.Drawing.Size(98, 21);
            this.rdoEndPeriod.TabIndex = 7;
            this.rdoEndPeriod.TabStop = true;
            this.rdoEndPeriod.Text = "End period";
            this.rdoEndPeriod.UseVisualStyleBackColor = true;
            // 
            // rdoStartPeriod
            // 
            this.rdoStartPeriod.AutoSize = true;
            this.rdoStartPeriod.Location = new global::System.Drawing.Point(108, 62);
            this.rdoStartPeriod.Margin = new global::System.Windows.Forms.Padding(3, 2, 3, 2);
            this.rdoStartPeriod.Name = "rdoStartPeriod";
            this.rdoStartPeriod.Size = new global::System.Drawing.Size(103, 21);
            this.rdoStartPeriod.TabIndex = 5;
            this.rdoStartPeriod.Text = "Start period";
            this.rdoStartPeriod.UseVisualStyleBackColor = true;
            // 
            // rdoMidPeriod
            // 
            this.rdoMidPeriod.AutoSize = true;
            this.rdoMidPeriod.Location = new global::System.Drawing.Point(108, 87);
            this.rdoMidPeriod.Margin = new global::System.Windows.Forms.Padding(3, 2, 3, 2);
            this.rdoMidPeriod.Name = "rdoMidPeriod";
            this.rdoMidPeriod.Size = new global::System.Drawing.Size(95, 21);
            this.rdoMidPeriod.TabIndex = 1;
            this.rdoMidPeriod.Text = "Mid period";
            this.rdoMidPeriod.UseVisualStyleBackColor = true;
            // 
            // Label1
            // 
            this.Label1.AutoSize = true;
            this.Label1.Location = new global::System.Drawing.Point(22, 25);
            this.Label1.Name = "Label1";
            this.Label1.Size = new global::System.Drawing.Size(49, 17);
            this.Label1.TabIndex = 29;
            this.Label1.Text = "Name:";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new global::System.Drawing.Point(18, 64);
            this.label2.Name = "label2";
            this.label2.Size = new global::System.Drawing.Size(83, 17);
            this.label2.TabIndex = 30;
            this.label2.Text = "Discount to:";
            // 
            // NewDiscount
            // 
            this.AcceptButton = this._btnAddFlag;
            this.AutoScaleDimensions = new global::System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = global::System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = global::System.Drawing.SystemColors.Window;
            this.CancelButton = this._btnCancel;
            this.ClientSize = new global::System.Drawing.Size(469, 208);
            this.Controls.Add(this.rdoEndPeriod);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.rdoMidPeriod);
            this.Controls.Add(this.rdoStartPeriod);
            this.Controls.Add(this.Label1);
            this.Controls.Add(this._btnCancel);
            this.Controls.Add(this._btnAddFlag);
            this.Controls.Add(this.txtName);
            this.FormBorderStyle = global::System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = (global::System.Drawing.Icon)resources.GetObject("$this.Icon");
            this.Margin = new global::System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "NewDiscount";
            this.StartPosition = global::System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "New Discount Factor";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        internal global::System.Windows.Forms.TextBox txtName;
        internal global::System.Windows.Forms.RadioButton rdoEndPeriod;
        internal global::System.Windows.Forms.RadioButton rdoStartPeriod;
        internal global::System.Windows.Forms.RadioButton rdoMidPeriod;
        internal global::System.Windows.Forms.Label Label1;
        private global::System.Windows.Forms.Label label2;

        private global::System.Windows.Forms.Button _btnCancel;

        internal global::System.Windows.Forms.Button btnCancel
        {
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get { return _btnCancel; }
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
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
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get { return _btnAddFlag; }
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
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
    }
}
