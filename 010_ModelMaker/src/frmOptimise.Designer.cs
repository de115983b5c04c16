namespace ModelMaker
{
    [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    partial class frmOptimise : global::System.Windows.Forms.Form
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
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(frmOptimise));
            this.txtChooseVar = new clsCustomAutoCompleteTextbox();
            this.lstPossibleSolve = new global::System.Windows.Forms.ListView();
            this.Label1 = new global::System.Windows.Forms.Label();
            this.Label2 = new global::System.Windows.Forms.Label();
            this.Button1 = new global::System.Windows.Forms.Button();
            this._btnRemove = new System.Windows.Forms.Button();
            this._btnAdd = new System.Windows.Forms.Button();
            this._btnOK = new System.Windows.Forms.Button();
            this._btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.txtChooseVar.AutoCompleteFormBorder = System.Windows.Forms.FormBorderStyle.None;
            this.txtChooseVar.AutoCompleteList = (System.Collections.Generic.List<string>)resources.GetObject("txtChooseVar.AutoCompleteList");
            this.txtChooseVar.AutoFitToLines = false;
            this.txtChooseVar.DiagramEquations = null;
            this.txtChooseVar.EnableDropDown = false;
            this.txtChooseVar.EventsOff = false;
            this.txtChooseVar.GetListFromDiagram = true;
            this.txtChooseVar.Location = new System.Drawing.Point(179, 21);
            this.txtChooseVar.MagicKeyToEnable = null;
            this.txtChooseVar.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.txtChooseVar.MasterAutoCompleteList = (System.Collections.Generic.List<string>)resources.GetObject("txtChooseVar.MasterAutoCompleteList");
            this.txtChooseVar.Name = "txtChooseVar";
            this.txtChooseVar.OnEnterSelect = false;
            this.txtChooseVar.SelectionMethods = clsCustomAutoCompleteTextbox.SelectOptions.OnTabPress;
            this.txtChooseVar.ShowAutoCompleteOnFocus = false;
            this.txtChooseVar.Size = new System.Drawing.Size(374, 22);
            this.txtChooseVar.TabIndex = 0;
            this.txtChooseVar.TextToMatch = "";
            this.txtChooseVar.UsingSquareBrackets = false;
            // 
            // lstPossibleSolve
            // 
            this.lstPossibleSolve.CheckBoxes = true;
            this.lstPossibleSolve.HideSelection = false;
            this.lstPossibleSolve.Location = new System.Drawing.Point(179, 68);
            this.lstPossibleSolve.Margin = new System.Windows.Forms.Padding(4);
            this.lstPossibleSolve.Name = "lstPossibleSolve";
            this.lstPossibleSolve.Size = new System.Drawing.Size(374, 118);
            this.lstPossibleSolve.TabIndex = 1;
            this.lstPossibleSolve.UseCompatibleStateImageBehavior = false;
            // 
            // Label1
            // 
            this.Label1.AutoSize = true;
            this.Label1.Location = new System.Drawing.Point(13, 21);
            this.Label1.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.Label1.Name = "Label1";
            this.Label1.Size = new System.Drawing.Size(133, 17);
            this.Label1.TabIndex = 2;
            this.Label1.Text = "New var to solve for";
            // 
            // Label2
            // 
            this.Label2.Location = new System.Drawing.Point(13, 65);
            this.Label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.Label2.Name = "Label2";
            this.Label2.Size = new System.Drawing.Size(155, 32);
            this.Label2.TabIndex = 3;
            this.Label2.Text = "Model will solve for any one of these";
            this.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // Button1
            // 
            this.Button1.Location = new System.Drawing.Point(856, -86);
            this.Button1.Margin = new System.Windows.Forms.Padding(4);
            this.Button1.Name = "Button1";
            this.Button1.Size = new System.Drawing.Size(100, 30);
            this.Button1.TabIndex = 4;
            this.Button1.Text = "Button1";
            this.Button1.UseVisualStyleBackColor = true;
            // 
            // _btnRemove
            // 
            this._btnRemove.Location = new System.Drawing.Point(576, 60);
            this._btnRemove.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this._btnRemove.Name = "_btnRemove";
            this._btnRemove.Size = new System.Drawing.Size(105, 33);
            this._btnRemove.TabIndex = 5;
            this._btnRemove.Text = "&Remove";
            this._btnRemove.UseVisualStyleBackColor = true;
            this._btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // _btnAdd
            // 
            this._btnAdd.Location = new System.Drawing.Point(576, 21);
            this._btnAdd.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this._btnAdd.Name = "_btnAdd";
            this._btnAdd.Size = new System.Drawing.Size(105, 33);
            this._btnAdd.TabIndex = 6;
            this._btnAdd.Text = "&Add";
            this._btnAdd.UseVisualStyleBackColor = true;
            this._btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // _btnOK
            // 
            this._btnOK.Location = new System.Drawing.Point(459, 207);
            this._btnOK.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this._btnOK.Name = "_btnOK";
            this._btnOK.Size = new System.Drawing.Size(105, 33);
            this._btnOK.TabIndex = 7;
            this._btnOK.Text = "OK";
            this._btnOK.UseVisualStyleBackColor = true;
            this._btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // _btnCancel
            // 
            this._btnCancel.Location = new System.Drawing.Point(576, 207);
            this._btnCancel.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this._btnCancel.Name = "_btnCancel";
            this._btnCancel.Size = new System.Drawing.Size(105, 33);
            this._btnCancel.TabIndex = 8;
            this._btnCancel.Text = "Cancel";
            this._btnCancel.UseVisualStyleBackColor = true;
            this._btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // frmOptimise
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.ClientSize = new System.Drawing.Size(703, 257);
            this.Controls.Add(this._btnCancel);
            this.Controls.Add(this._btnOK);
            this.Controls.Add(this._btnAdd);
            this.Controls.Add(this._btnRemove);
            this.Controls.Add(this.Button1);
            this.Controls.Add(this.Label2);
            this.Controls.Add(this.Label1);
            this.Controls.Add(this.lstPossibleSolve);
            this.Controls.Add(this.txtChooseVar);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmOptimise";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Choose what to optimise for";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        internal clsCustomAutoCompleteTextbox txtChooseVar;
        internal global::System.Windows.Forms.ListView lstPossibleSolve;
        internal global::System.Windows.Forms.Label Label1;
        internal global::System.Windows.Forms.Label Label2;
        internal global::System.Windows.Forms.Button Button1;
        private global::System.Windows.Forms.Button _btnRemove;
        private global::System.Windows.Forms.Button _btnAdd;
        private global::System.Windows.Forms.Button _btnOK;
        private global::System.Windows.Forms.Button _btnCancel;

        internal System.Windows.Forms.Button btnRemove
        {
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get { return _btnRemove; }
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_btnRemove != null)
                {
                    _btnRemove.Click -= btnRemove_Click;
                }

                _btnRemove = value;
                if (_btnRemove != null)
                {
                    _btnRemove.Click += btnRemove_Click;
                }
            }
        }

        internal System.Windows.Forms.Button btnAdd
        {
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get { return _btnAdd; }
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_btnAdd != null)
                {
                    _btnAdd.Click -= btnAdd_Click;
                }

                _btnAdd = value;
                if (_btnAdd != null)
                {
                    _btnAdd.Click += btnAdd_Click;
                }
            }
        }

        internal System.Windows.Forms.Button btnOK
        {
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get { return _btnOK; }
            [global::System.Runtime.CompilerServices.MethodImpl(global::System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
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

        internal System.Windows.Forms.Button btnCancel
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
    }
}
