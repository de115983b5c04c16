/*
 * Dialog that lets the user pick an item by typing into a custom autocomplete textbox. Pressing OK
 * or Return sets DialogResult to OK and hides the form, while Cancel sets it to Cancel. The form
 * is hidden rather than closed, so the caller can still read the textbox afterwards. Each control
 * sits behind a wrapper property whose setter moves the event handler from the old control to the
 * new one. InitializeComponent assigns the backing fields directly and wires the handlers itself.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace ModelMaker
{
    /// <summary>
    /// Lets the user choose an item by typing part of its name
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public class GetItemNameAuto : Form
    {
        #region Constructors

        public GetItemNameAuto()
        {
            //This call is required by the Windows Form Designer.
            InitializeComponent();

            //Add any initialization after the InitializeComponent() call
            ClsCustomAutoCompleteTextbox1.Name = "ClsCustomAutoCompleteTextbox1";
            // Renames the controls after InitializeComponent, replacing the designer's
            // underscore-prefixed names.
            _btnOK.Name = "btnOK";
            _btnCancel.Name = "btnCancel";
        }

        #endregion  // Constructors

        #region _Form Overrides_

        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            // base.Dispose sits in finally so the form is disposed even if disposing the container
            // throws.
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
        private System.ComponentModel.IContainer components;
        private clsCustomAutoCompleteTextbox _ClsCustomAutoCompleteTextbox1;

        /// <summary>
        /// Synchronized locks on the form instance for each get and set; the setter unhooks
        /// ItemSelected from the old textbox before hooking the new one, so the handler never stays
        /// attached to a replaced control.
        /// </summary>
        internal clsCustomAutoCompleteTextbox ClsCustomAutoCompleteTextbox1
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _ClsCustomAutoCompleteTextbox1;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            set
            {
                if (_ClsCustomAutoCompleteTextbox1 != null)
                {
                    _ClsCustomAutoCompleteTextbox1.ItemSelected -= ClsCustomAutoCompleteTextbox1_ItemSelected;
                }

                _ClsCustomAutoCompleteTextbox1 = value;
                if (_ClsCustomAutoCompleteTextbox1 != null)
                {
                    _ClsCustomAutoCompleteTextbox1.ItemSelected += ClsCustomAutoCompleteTextbox1_ItemSelected;
                }
            }
        }

        private System.Windows.Forms.Button _btnOK;

        /// <summary>
        /// Same rewiring pattern as the textbox property: Click moves from the old button to the
        /// new one.
        /// </summary>
        internal System.Windows.Forms.Button btnOK
        {
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            get
            {
                return _btnOK;
            }

            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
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

        private System.Windows.Forms.Button _btnCancel;

        /// <summary>
        /// Same rewiring pattern for the Cancel button's Click handler.
        /// </summary>
        internal System.Windows.Forms.Button btnCancel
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
        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(GetItemNameAuto));

            _ClsCustomAutoCompleteTextbox1 = new clsCustomAutoCompleteTextbox();
            _btnOK = new System.Windows.Forms.Button();
            _btnCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // ClsCustomAutoCompleteTextbox1
            // 
            _ClsCustomAutoCompleteTextbox1.AcceptsTab = true;
            _ClsCustomAutoCompleteTextbox1.AutoCompleteFormBorder = System.Windows.Forms.FormBorderStyle.None;
            _ClsCustomAutoCompleteTextbox1.AutoCompleteList = (System.Collections.Generic.List<string>)resources.GetObject("_ClsCustomAutoCompleteTextbox1.AutoCompleteList");
            _ClsCustomAutoCompleteTextbox1.AutoFitToLines = false;
            _ClsCustomAutoCompleteTextbox1.DiagramEquations = null;
            _ClsCustomAutoCompleteTextbox1.EnableDropDown = false;
            _ClsCustomAutoCompleteTextbox1.EventsOff = false;
            _ClsCustomAutoCompleteTextbox1.GetListFromDiagram = true;
            _ClsCustomAutoCompleteTextbox1.Location = new System.Drawing.Point(25, 13);
            _ClsCustomAutoCompleteTextbox1.MagicKeyToEnable = null;
            _ClsCustomAutoCompleteTextbox1.Margin = new System.Windows.Forms.Padding(4);
            _ClsCustomAutoCompleteTextbox1.MasterAutoCompleteList = (System.Collections.Generic.List<string>)resources.GetObject("_ClsCustomAutoCompleteTextbox1.MasterAutoCompleteList");
            _ClsCustomAutoCompleteTextbox1.Multiline = true;
            _ClsCustomAutoCompleteTextbox1.Name = "_ClsCustomAutoCompleteTextbox1";
            _ClsCustomAutoCompleteTextbox1.OnEnterSelect = false;
            _ClsCustomAutoCompleteTextbox1.SelectionMethods = clsCustomAutoCompleteTextbox.SelectOptions.OnTabPress;
            _ClsCustomAutoCompleteTextbox1.ShowAutoCompleteOnFocus = false;
            _ClsCustomAutoCompleteTextbox1.Size = new System.Drawing.Size(657, 24);
            _ClsCustomAutoCompleteTextbox1.TabIndex = 0;
            _ClsCustomAutoCompleteTextbox1.TextToMatch = "";
            _ClsCustomAutoCompleteTextbox1.UsingSquareBrackets = false;
            _ClsCustomAutoCompleteTextbox1.ItemSelected += new clsCustomAutoCompleteTextbox.ItemSelectedEventHandler(ClsCustomAutoCompleteTextbox1_ItemSelected);
            // 
            // btnOK
            // 
            _btnOK.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            _btnOK.Location = new System.Drawing.Point(465, 62);
            _btnOK.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            _btnOK.Name = "_btnOK";
            _btnOK.Size = new System.Drawing.Size(105, 33);
            _btnOK.TabIndex = 1;
            _btnOK.Text = "OK";
            _btnOK.UseVisualStyleBackColor = true;
            _btnOK.Click += new System.EventHandler(btnOK_Click);
            // 
            // btnCancel
            // 
            _btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            _btnCancel.Location = new System.Drawing.Point(582, 62);
            _btnCancel.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            _btnCancel.Name = "_btnCancel";
            _btnCancel.Size = new System.Drawing.Size(105, 33);
            _btnCancel.TabIndex = 2;
            _btnCancel.Text = "Cancel";
            _btnCancel.UseVisualStyleBackColor = true;
            _btnCancel.Click += new System.EventHandler(btnCancel_Click);
            // 
            // GetItemNameAuto
            // 
            this.AcceptButton = _btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(8.0f, 16.0f);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.CancelButton = _btnCancel;
            this.ClientSize = new System.Drawing.Size(710, 114);
            this.Controls.Add(_btnCancel);
            this.Controls.Add(_btnOK);
            this.Controls.Add(_ClsCustomAutoCompleteTextbox1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Margin = new System.Windows.Forms.Padding(4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "GetItemNameAuto";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Choose an item by typing part of its name";
            this.KeyDown += GetItemNameAuto_KeyDown;
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion _Form Overrides_

        #region Handlers
        private void btnOK_Click(object sender, EventArgs e)
        {
            // The handler sets the form's result to OK itself, whatever DialogResult the button
            // carries.
            DialogResult = DialogResult.OK;
            Hide();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            // Cancel is also the form's CancelButton, so Escape takes the same result.
            Hide();
        }

        /// <summary> Shows the selected item's text while the textbox's events are switched off. </summary>
        private void ClsCustomAutoCompleteTextbox1_ItemSelected(object sender, clsCustomAutoCompleteTextbox.clsItemSelectedEventArgs e)
        {
            // The previous EventsOff value is saved and restored, rather than reset to false, so
            // events the caller had switched off stay off after the text is replaced.
            bool eventsOff = ClsCustomAutoCompleteTextbox1.EventsOff;
            ClsCustomAutoCompleteTextbox1.EventsOff = true;
            ClsCustomAutoCompleteTextbox1.Text = e.ItemText;
            ClsCustomAutoCompleteTextbox1.EventsOff = eventsOff;
        }

        private void GetItemNameAuto_KeyDown(object sender, KeyEventArgs e)
        {
            // Return ends the dialog with OK, the same as the OK button.
            if (e.KeyCode == Keys.Return)
            {
                DialogResult = DialogResult.OK;
                Hide();
            }
        }
        #endregion Handlers
    }
}
