/*
 * Shows a borderless, always-on-top wait screen with a message, a progress bar and an optional
 * Cancel button, updated by a long-running operation that may call it from another thread.
 * SetMessage, InitProgress, SetProgress and SetAllowCancellation wait briefly for the target
 * control's handle through handleAvailable, then post the change with BeginInvoke. SetProgress and
 * SetAllowCancellation apply the change directly when already on the UI thread. Cancel does not
 * close the form; it only raises CancellationRequested for the owner to act on.
 */
using System;
using FenbeRo;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace ModelMaker
{
    public class PleaseWaitForm : Form
    {
        private IContainer components;
        internal Label LabelMessage;
        private PictureBox pictureBox1;
        private Label label1;
        private ModelMaker.Wait_form.CustomProgressBar customProgressBar1;
        private Button btnCancel;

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

        private void InitializeComponent()
        {
            LabelMessage = new Label();
            label1 = new Label();
            pictureBox1 = new PictureBox();
            customProgressBar1 = new ModelMaker.Wait_form.CustomProgressBar();
            btnCancel = new Button();
            ((ISupportInitialize)pictureBox1).BeginInit();
            SuspendLayout();
            // 
            // LabelMessage
            // 
            LabelMessage.Font = new Font("Tahoma", 9.75f, FontStyle.Regular, GraphicsUnit.Point, 0);
            LabelMessage.ForeColor = Color.White;
            LabelMessage.Location = new Point(9, 110);
            LabelMessage.Name = "LabelMessage";
            LabelMessage.Size = new Size(429, 25);
            LabelMessage.TabIndex = 1;
            LabelMessage.Text = "Please wait...";
            LabelMessage.TextAlign = ContentAlignment.MiddleCenter;
            // 
            // label1
            // 
            label1.AutoSize = true;
            label1.Font = new Font("Roboto", 10.8f, FontStyle.Regular, GraphicsUnit.Point, 0);
            label1.ForeColor = Color.White;
            label1.Location = new Point(116, 92);
            label1.Margin = new Padding(0);
            label1.Name = "label1";
            label1.Size = new Size(225, 18);
            label1.TabIndex = 3;
            label1.Text = "Built by modellers, for modellers";
            label1.TextAlign = ContentAlignment.MiddleCenter;
            // 
            // pictureBox1
            // 
            pictureBox1.Image = ModelMaker.My.Resources.Resources.Openbox_white_logo;
            pictureBox1.Location = new Point(85, 11);
            pictureBox1.Margin = new Padding(2);
            pictureBox1.Name = "pictureBox1";
            pictureBox1.Size = new Size(286, 79);
            pictureBox1.SizeMode = PictureBoxSizeMode.StretchImage;
            pictureBox1.TabIndex = 2;
            pictureBox1.TabStop = false;
            // 
            // customProgressBar1
            // 
            customProgressBar1.BackColor = Color.White;
            customProgressBar1.ForeColor = Color.FromArgb(61, 138, 149);
            customProgressBar1.Location = new Point(11, 139);
            customProgressBar1.Margin = new Padding(2);
            customProgressBar1.Name = "customProgressBar1";
            customProgressBar1.Size = new Size(426, 17);
            customProgressBar1.TabIndex = 4;
            // 
            // btnCancel
            // 
            btnCancel.Location = new Point(189, 163);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 23);
            btnCancel.TabIndex = 5;
            btnCancel.Text = "Cancel";
            btnCancel.UseVisualStyleBackColor = true;
            btnCancel.Click += new EventHandler(btnCancel_Click);
            // 
            // PleaseWaitForm
            // 
            AutoScaleDimensions = new SizeF(6f, 13f);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.FromArgb(115, 205, 215);
            ClientSize = new Size(453, 193);
            ControlBox = false;
            Controls.Add(btnCancel);
            Controls.Add(customProgressBar1);
            Controls.Add(label1);
            Controls.Add(pictureBox1);
            Controls.Add(LabelMessage);
            FormBorderStyle = FormBorderStyle.None;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "PleaseWaitForm";
            ShowIcon = false;
            StartPosition = FormStartPosition.Manual;
            TopMost = true;
            ((ISupportInitialize)pictureBox1).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        public PleaseWaitForm()
        {
            InitializeComponent();
        }

        public event EventHandler CancellationRequested;

        private static bool handleAvailable(Control tControl)
        {
            return handleAvailable(tControl, 100, 10);
        }

        /// <summary>
        /// Polls IsHandleCreated, sleeping delay ms between checks, for at most noOfTries checks;
        /// the default overload waits up to 10 × 100 ms, about a second, blocking the calling
        /// thread. It returns true once a handle exists and false when i reaches noOfTries, so
        /// noOfTries 0 gives false.
        /// </summary>
        private static bool handleAvailable(Control tControl, int delay, int noOfTries)
        {
            int i = 0;
            for (; !tControl.IsHandleCreated && i < noOfTries; i++)
            {
                Thread.Sleep(delay);
            }
            return i < noOfTries;
        }

        public void SetMessage(string msg)
        {
            // The update is posted even from the UI thread, and the message is dropped if no
            // handle appears within the wait.
            if (handleAvailable(LabelMessage))
            {
                LabelMessage.BeginInvoke(new Action(() => SetLabelMessage(msg)));
            }
        }

        public void SetLabelMessage(string msg)
        {
            LabelMessage.Text = msg;
            Telemetry.LogUserAction(msg);
        }

        public void SetProgress(int value)
        {
            if (customProgressBar1.InvokeRequired)
            {
                if (handleAvailable(customProgressBar1))
                {
                    customProgressBar1.BeginInvoke(new Action(() => SetProgressValue(value)));
                }
            }
            else
            {
                SetProgressValue(value);
            }
        }

        public void SetProgressValue(int value)
        {
            // Values outside Minimum..Maximum are ignored; e.g. with a 0 to 100 range, 150 leaves
            // the bar where it was.
            if (value >= customProgressBar1.Minimum & value <= customProgressBar1.Maximum)
                customProgressBar1.Value = value;
        }

        public void InitProgress(string msg, int min, int max)
        {
            // Once a handle exists this is posted to the UI thread, even when called from it, so
            // the range is applied only after the caller returns.
            if (handleAvailable(customProgressBar1))
            {
                customProgressBar1.BeginInvoke(new Action(() => InitProgressBar(msg, min, max)));
            }
        }

        /// <summary>
        /// Also logs the message as a user action, as SetLabelMessage does.
        /// </summary>
        public void InitProgressBar(string msg, int min, int max)
        {
            LabelMessage.Text = msg;
            Telemetry.LogUserAction(msg);
            customProgressBar1.Minimum = min;
            customProgressBar1.Maximum = max;
        }

        public void SetAllowCancellation(bool allow)
        {
            if (btnCancel.InvokeRequired)
            {
                if (handleAvailable(btnCancel))
                {
                    btnCancel.BeginInvoke(new Action(() => btnCancel.Visible = allow));
                }
            }
            else
            {
                btnCancel.Visible = allow;
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // Only raises the event; hiding or closing the form is left to its subscribers.
            CancellationRequested?.Invoke(this, EventArgs.Empty);
        }
   
    }



}
