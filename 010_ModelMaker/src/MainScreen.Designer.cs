namespace ModelMaker
{
    partial class MainScreen
    {
        private System.ComponentModel.IContainer components;
        internal UISupport.CustomComboBox CustomComboBoxTxtUnits;
        internal System.Windows.Forms.Control elementHostProjectView; // an ElementHost; typed as its base so the class also loads where WindowsFormsIntegration is missing (Mono)

        [System.Diagnostics.DebuggerNonUserCode]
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

        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            var resources = new System.ComponentModel.ComponentResourceManager(typeof(MainScreen));
            this.elementHostProjectView = new System.Windows.Forms.Integration.ElementHost();
            this.SuspendLayout();
            // 
            // elementHostProjectView
            // 
            this.elementHostProjectView.Dock = System.Windows.Forms.DockStyle.Fill;
            this.elementHostProjectView.Location = new System.Drawing.Point(0, 0);
            this.elementHostProjectView.Name = "elementHostProjectView";
            this.elementHostProjectView.Size = new System.Drawing.Size(434, 296);
            this.elementHostProjectView.TabIndex = 30;
            this.elementHostProjectView.Text = "ElementHost1";
            ((System.Windows.Forms.Integration.ElementHost)this.elementHostProjectView).Child = null;
            // 
            // MainScreen
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(434, 296);
            this.Controls.Add(this.elementHostProjectView);
            this.Icon = (System.Drawing.Icon)resources.GetObject("$this.Icon");
            this.KeyPreview = true;
            this.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.Name = "MainScreen";
            this.Text = "Openbox";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.MainForm_Closing);
            this.Closed += new System.EventHandler(this.MainScreen_Closed);
            this.Disposed += new System.EventHandler(this.MainScreen_Disposed);
            this.ResumeLayout(false);
        }
    }
}
