/*
 * Rebuilds a cached renderer's bitmap during a render operation. Begin with copy set makes a new
 * bitmap the size of the current one, and Copy draws regions of the old bitmap into it.
 * FinishAsync swaps the new bitmap into the renderer, completes it and raises invalidation, while
 * CancelAsync only aborts. Copy needs Begin(true) first, because it draws through the graphics
 * that Begin creates.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading.Tasks;

internal class ImageCacheUpdater : RenderOperation.Handler
{
	private Bitmap _bitmap;

	private Graphics _graphics;

	internal ImageCacheUpdater(OperationContext context) : base(context)
	{
	}

	internal override void Begin(bool copy)
	{
		if (copy)
		{
			CachedRenderer cachedRenderer = this.renderer;
			Bitmap current = cachedRenderer.GetBitmap();
			this._bitmap = cachedRenderer.CreateBitmap(current.Width, current.Height);
			this._graphics = Graphics.FromImage(this._bitmap);
		}
	}

	internal override void Copy(GridRect destination, GridRect source)
	{
		// Rectangles arrive in target coordinates, and subtracting the offset maps them into
		// bitmap pixels; with OffsetX 100, source X 150 becomes 50.
		source.X = source.X - base.Target.OffsetX;
		source.Y = source.Y - base.Target.OffsetY;
		destination.X = destination.X - base.Target.OffsetX;
		destination.Y = destination.Y - base.Target.OffsetY;
		Bitmap current = this.renderer.GetBitmap();
		// SourceCopy overwrites destination pixels, alpha included, instead of blending them; the
		// default mode is restored right after the draw.
		this._graphics.CompositingMode = CompositingMode.SourceCopy;
		this._graphics.DrawImage(current, destination.X, destination.Y, GridUtils.ToRectangle(source), GraphicsUnit.Pixel);
		this._graphics.CompositingMode = CompositingMode.SourceOver;
	}

	internal override Task FinishAsync(OperationState state, RenderResult.Status status)
	{
		if (this._graphics != null)
		{
			this._graphics.Dispose();
			this._graphics = null;
		}
		if (this._bitmap != null)
		{
			this.renderer.SetBitmap(this._bitmap);
			this._bitmap = null;
		}
		this.renderer.Complete(state);
		if (base.IsPending)
		{
			status.SetChanged(true);
			base.SetState(RenderState.Done);
		}
		base.Invalidation.Set(true);
		return TaskUtils.Completed;
	}

	internal override Task CancelAsync(OperationState state)
	{
		this.renderer.Abort(state);
		return TaskUtils.Completed;
	}

	private CachedRenderer renderer
	{
		get
		{
			return (CachedRenderer)base.Target;
		}
	}
}
