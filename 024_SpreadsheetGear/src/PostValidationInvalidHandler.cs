/*
 * An InvalidHandler that reports it need not draw and keeps the default cursor, passing paint and
 * pointer work to Host() and then resetting its frame with Init. Decompressed Values are handed
 * out at most once: ExtractValues and DoClientRendererEvents both use Values and then clear them
 * with SetValueBitmaps(null). GetValueBitmaps refreshes on every call.
 */
using System;
using System.Threading.Tasks;

internal abstract class PostValidationInvalidHandler : InvalidHandler
{
	internal PostValidationInvalidHandler(RangePresenter rangePresenter, IController controller)
        : base(rangePresenter, controller)
	{
	}

    internal override CursorShape GetCursor(IGetState getState)
    {
        return CursorShape.Default;
    }

    internal override Task<bool> ShouldDraw(IDrawContext drawContext, IGetState getState)
    {
        return TPL.Wrap(false);
    }

	internal override async Task<ValueBitmaps> GetValueBitmaps(IDrawContext drawContext, IGetState getState)
	{
		ValueBitmaps valueBitmaps = await TPL.Observe(drawContext, base.GetValueBitmaps(drawContext, getState));
		this.Refresh();
		return valueBitmaps;
	}

	internal override async Task Draw(IDrawContext drawContext, IGetState getState, int borderBits)
	{
		// Host painting and the reset run only when borderBits is 5 or more; smaller values leave
		// the handler as it was.
		if (borderBits >= 5)
		{
			await TPL.Await(drawContext, this.Host().Paint(drawContext, getState));
			this.Init();
		}
	}

	internal override Task DoPointerEvent(IDrawContext drawContext, IGetState getState)
	{
		// The Host call and the reset run inside the callback queued on
		// PointerQueue.For(drawContext), so Init runs only after HandlePointer has finished.
		return TPL.Await(drawContext, PointerQueue.For(drawContext).Run(async () =>
		{
			await TPL.Await(drawContext, this.Host().HandlePointer(drawContext, getState));
			this.Init();
		}));
	}

    private void Init()
    {
        // Both corners get the same offsets with an empty result; offsets (3, 7) give Init(3, 7,
        // 3, 7, Empty).
        this.Init(this.OffsetX(), this.OffsetY(), this.OffsetX(), this.OffsetY(), ValidationResult.Empty);
    }

    internal override bool IsAlwaysVolatile(IGetState getState)
    {
        // A formula is always volatile unless the range is being interacted with and the DV flag
        // is off; a non-formula never is.
        return (!this.RangePresenter().IsInteracting() || this.Flags().IsValidationDV()) && this.Flags().IsFormula();
    }

	internal override async Task<ValueBitmaps> ExtractValues(IDrawContext drawContext, IGetState getState)
	{
            // The base task starts first and is the fallback result when no Values exist after
            // decompression.
            Task<ValueBitmaps> valueBitmaps = TPL.Observe(base.ExtractValues(drawContext, getState));
            getState.SlowPath = true;

            // Holds IsInvalid(), so the ref count below is dropped only when
            // IsInvalid() is true.
            bool invalid = this.IsInvalid();

            await TPL.Await(drawContext, this.DecompressValues(drawContext));

            if (this.Values != null)
            {
                if (invalid)
                {
                    BitmapsData bitmaps = this.Values as BitmapsData;
                    if (bitmaps != null)
                        bitmaps.DecrementRefCount();
                }
                valueBitmaps = TPL.Wrap(this.Values);
                // Clearing the stored bitmaps means a later call with nothing new to decompress
                // falls back to the base result.
                base.SetValueBitmaps(null);
            }

            return await valueBitmaps;
        }

	internal override bool IsVolatile(IGetState getState)
	{
		return this.Flags().IsValidationDV()
			&& this.Flags().IsFormula();
	}

	internal override async Task DoClientRendererEvents(IDrawContext drawContext, bool force)
	{
		await TPL.Await(drawContext, this.DecompressValues(drawContext));
		if (this.Values != null)
		{
			await TPL.Await(drawContext, this.Values.DoClientRendererEvents(drawContext, force));
			this.SetValueBitmaps(null);
		}
	}
}
