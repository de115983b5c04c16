using System.Drawing;
using 橧;

/// <summary>
/// Draws its text followed by a horizontal rule that runs from the end of the text to the right
/// edge at mid-height. It cannot be selected, repaints when text or Enabled changes, and takes its
/// default size and text drawing from metrics cached in one field.
/// </summary>
internal class LabelSeparatorControl : System.Windows.Forms.Control {
	private 숱 metrics;

	protected override System.Drawing.Size DefaultSize
	{
		get
		{
			숱 a = GetMetrics();
			return new System.Drawing.Size(a.遑(), a.轊());
		}
	}

	public LabelSeparatorControl()
	{
		SetStyle(System.Windows.Forms.ControlStyles.Selectable, value: false);
	}

	protected override void OnEnabledChanged(System.EventArgs e)
	{
		base.OnEnabledChanged(e);
		Invalidate();
	}

	protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
	{
		_ = Enabled;
		Graphics graphics = e.Graphics;
		Rectangle clientRectangle = ClientRectangle;
		int num = clientRectangle.X - 3;
		숱 a = GetMetrics();
		System.Drawing.Size size = 쌸.訧(graphics, a, FontStyle.Regular, clientRectangle, Text, Enabled, num);
		// The rule starts one pixel before the text's right end, and the text starts 3 pixels left
		// of the client area.
		num = num + size.Width - 1;
		int num2 = clientRectangle.Y + clientRectangle.Height / 2;
		int right = clientRectangle.Right;
		graphics.DrawLine(System.Drawing.SystemPens.ControlDark, num, num2, right, num2);
	}

	protected override void OnTextChanged(System.EventArgs e)
	{
		base.OnTextChanged(e);
		Invalidate();
	}

	private 숱 GetMetrics()
	{
		// The ref lets 숱.訧 fill the cached field.
		return 숱.訧(this, ref metrics);
	}
}
