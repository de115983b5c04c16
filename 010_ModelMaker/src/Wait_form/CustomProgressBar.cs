/*
 * Owner-drawn progress bar that renders into an off-screen bitmap and copies it to the screen,
 * reporting any drawing failure to telemetry instead of throwing.
 */
using System;
using FenbeRo;
using System.Drawing;
using System.Windows.Forms;

namespace ModelMaker.Wait_form
{
    class CustomProgressBar : ProgressBar
    {
		public CustomProgressBar()
        {
			SetStyle(ControlStyles.UserPaint, true);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            //do not paint the background
        }


		protected override void OnPaint(PaintEventArgs e) {
			try {
				using(Image img = new Bitmap(Width, Height))                {
					using(Graphics g = Graphics.FromImage(img)) {
						SolidBrush brush = null;
						Rectangle bounds = new Rectangle(0, 0, Width, Height);
						if(brush == null || brush.Color != ForeColor) {
							brush = new SolidBrush(ForeColor);
						}
						if(ProgressBarRenderer.IsSupported) {
							try {
								// A renderer ArgumentException is reported, but the fill is still
								// drawn.
								ProgressBarRenderer.DrawHorizontalBar(g, bounds);
							} catch(ArgumentException ex) {
								Telemetry.ReportException(ex, bounds, false);
							}
						}
						bounds.Inflate(new Size(-2, -2));
						// The fill is proportional to Value/Maximum inside a 2-pixel inset. For
						// example, a width of 104 leaves 100 inside, so Value 30 of 100 fills 30
						// pixels. A zero width is raised to 1.
						bounds.Width = (int)(bounds.Width *((double)Value / Maximum));
						if(bounds.Width == 0) {
							bounds.Width = 1;
						}
						g.FillRectangle(brush, 2, 2, bounds.Width, bounds.Height);
						e.Graphics.DrawImage(img, 0, 0);
					}
				}
			} catch(Exception ex) {
				Telemetry.ReportException(ex, null, true);
			}
		}
	}
}
