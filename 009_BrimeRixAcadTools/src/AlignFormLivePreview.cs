/*
 * Runs a modal align dialog with live preview. Nine anchor buttons, each tagged with an
 * EntityBounding.Align value, and the rotate check box all go to one handler. That handler sends
 * the chosen anchor and mode to both cnt and transform, then redraws the preview. The form's own
 * Tag remembers the last pressed button. The caller must assign cnt and transform before the
 * dialog is used.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using BrimeRix.ACADLib;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools
{
    public partial class AlignFormLivePreview : Form
	{
		/// <summary>
		/// Receives the anchor and mode. While it is null, every click and check box change is
		/// ignored.
		/// </summary>
		internal Align cnt;
		internal Transformation transform;

		/// <summary>
		/// Used to clear every highlight before the pressed button is marked.
		/// </summary>
		private readonly List<Button> _alignButtons = new List<Button>();

		public AlignFormLivePreview()
		{
			InitializeComponent();
			this.Translate(true);

			// align buttons
			btnTopLeft.Tag = EntityBounding.Align.TopLeft;
			btnTopCenter.Tag = EntityBounding.Align.TopCenter;
			btnTopRight.Tag = EntityBounding.Align.TopRight;
			btnMiddleLeft.Tag = EntityBounding.Align.MiddleLeft;
			btnCenter.Tag = EntityBounding.Align.MiddleCenter;
			btnMiddleRight.Tag = EntityBounding.Align.MiddleRight;
			btnBottomLeft.Tag = EntityBounding.Align.BottomLeft;
			btnBottomCenter.Tag = EntityBounding.Align.BottomCenter;
			btnBottomRight.Tag = EntityBounding.Align.BottomRight;
			_alignButtons.Add(btnTopLeft);
			_alignButtons.Add(btnTopCenter);
			_alignButtons.Add(btnTopRight);
			_alignButtons.Add(btnMiddleLeft);
			_alignButtons.Add(btnCenter);
			_alignButtons.Add(btnMiddleRight);
			_alignButtons.Add(btnBottomLeft);
			_alignButtons.Add(btnBottomCenter);
			_alignButtons.Add(btnBottomRight);
			foreach (var button in _alignButtons)
			{
				button.FlatAppearance.BorderSize = 0;
				button.BackColor = SystemColors.Control;
			}
		}

		private void AlignFormLivePreview_FormClosing(object sender, FormClosingEventArgs e)
		{
			// Runs on every close, including after OK, which has already called ClearPreview with
			// cnt.Debug.
			transform.ClearPreview(false);
		}


		private void Align_Buttons_Click(object sender, EventArgs e)
		{
			if (cnt == null) return;

			foreach (var button in _alignButtons)
			{
				button.FlatAppearance.BorderSize = 0;
				button.BackColor = SystemColors.Control;
			}

			// The check box also ends up here. Its sender is not a Button, so the anchor stays
			// unchanged and only the mode is updated.
			var button1 = sender as Button;
			if (button1 != null && button1.Tag.GetType() == typeof (EntityBounding.Align))
			{
                cnt.AlignBy((EntityBounding.Align)button1.Tag);
                transform.AlignBy = (EntityBounding.Align)button1.Tag;
				Tag = button1;
			}

			// Re-highlights the remembered button after the reset loop, even when the check box
			// raised the event.
			if (Tag != null)
			{
				var pressedButton = Tag as Button;
				if (pressedButton != null)
				{
					pressedButton.FlatAppearance.BorderSize = 1;
					pressedButton.BackColor = SystemColors.GradientActiveCaption;
				}
			}

			cnt.AlignMode(chbRotate.Checked ? EntityBounding.Mode.MoveAndRotate : EntityBounding.Mode.Move);
			// The same mode goes to both objects so they stay in step.
			transform.AlignMode = chbRotate.Checked ? EntityBounding.Mode.MoveAndRotate : EntityBounding.Mode.Move;

			transform.Preview();
            // Keeps the modal dialog open after a preview click.
            DialogResult = DialogResult.None;
		}

		private void btnCancel_Click(object sender, EventArgs e)
		{
			DialogResult = DialogResult.Cancel;
			Close();
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			transform.ClearPreview(cnt.Debug);

			// If no anchor or no mode has been chosen, OK reports Cancel.
			if (transform.AlignBy == EntityBounding.Align.None || transform.AlignMode == EntityBounding.Mode.None)
			{
				DialogResult = DialogResult.Cancel;
			}
			else
			{
				DialogResult = DialogResult.OK;
			}
			Close();
		}

		private void AlignFormLivePreview_Load(object sender, EventArgs e)
		{
		}

        private void AlignFormLivePreview_Shown(object sender, EventArgs e)
        {
            // If the form is reported off screen, it is moved to (100, 100).
            if (!MiteroNetUtils.IsOnScreen(this))
            {
                this.Location = new Point(100, 100);
            }
        }
	}
}
