/*
 * Works out a square check area from each menu item's content bounds while the item background is
 * painted. It later fills that area with a custom check background, before the standard check,
 * when custom checks are enabled. The area is shared state, so the background pass must run before
 * the check pass for the same item.
 */
using System.Drawing;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

internal class CheckMenuRenderer : ToolStripProfessionalRenderer
{
	private Rectangle checkRectangle;

	private readonly Control control;

	private DpiMetrics metrics;

	internal CheckMenuRenderer(Control control)
	{
		this.control = control;
	}

	[SpecialName]
	internal Rectangle GetCheckRectangle()
	{
		return checkRectangle;
	}

	protected override void OnRenderMenuItemBackground(ToolStripItemRenderEventArgs e)
	{
		if (e.Item is ToolStripMenuItem toolStripMenuItem)
		{
			int dx = -this.GetMetrics().Scale(2);
			Rectangle contentRectangle = toolStripMenuItem.ContentRectangle;
			checkRectangle.X = contentRectangle.X;
			checkRectangle.Y = contentRectangle.Y;
			// The square's side is the content height, shrunk by two scaled pixels on each side.
			// For example, a height of 22 at scale 1 gives an 18×18 square at (X+2, Y+2).
			checkRectangle.Width = (checkRectangle.Height = contentRectangle.Height);
			checkRectangle.Inflate(dx, dx);
			base.OnRenderMenuItemBackground(e);
		}
	}

	private DpiMetrics GetMetrics()
	{
		return DpiMetrics.GetOrCreate(control, ref metrics);
	}

	protected override void OnRenderItemCheck(ToolStripItemImageRenderEventArgs e)
	{
		if (RenderingOptions.IsCustomCheckEnabled())
		{
			MenuDrawing.DrawCheckBackground(e.Graphics, checkRectangle);
		}
		base.OnRenderItemCheck(e);
	}
}
