/*
 * Shows a resize handle for a failed validation. ShouldDraw asks Validator() for the result at the
 * active cell, selection and sheet, stores it, and draws only when it is invalid. The stored
 * result's Position picks the resize cursor and which edges Init gives offsets to. Paint and
 * pointer events go to Host() and then call Init. The nested GuardedStep is a fixed variant with a
 * move cursor that builds bitmaps only on commit.
 */
using System;
using System.Threading.Tasks;

internal abstract class ValidationInvalidHandler : InvalidHandler
{
	/// <summary>
	/// Written by every ShouldDraw overload and read by Position and Init, so the cursor and frame
	/// follow the most recent ShouldDraw call.
	/// </summary>
	private ValidationResult result;

	internal ValidationInvalidHandler(RangePresenter rangePresenter, IController controller)
        : base(rangePresenter, controller)
	{
	}

	internal ValidationResult Result
	{
		get { return result; }
	}

	internal override CursorShape GetCursor(IGetState getState)
	{
		switch (this.Position)
		{
			case HandlePosition.TopLeft:
			case HandlePosition.BottomRight:
				return CursorShape.SizeNWSE;
			case HandlePosition.TopRight:
			case HandlePosition.BottomLeft:
				return CursorShape.SizeNESW;
			case HandlePosition.Top:
			case HandlePosition.Bottom:
				return CursorShape.SizeNS;
			case HandlePosition.Left:
			case HandlePosition.Right:
				return CursorShape.SizeWE;
			default:
				return CursorShape.Default;
		}
	}

	internal override Task<bool> ShouldDraw(IDrawContext drawContext, IGetState getState)
	{
		ValidationResult result;
		Changed changed;
		base.Validator().GetValidationResult(getState.ActiveCell, getState.Selection, getState.Sheet, out result, out changed);
		this.result = result;

		return TPL.Wrap(!this.result.IsValid);
	}

	internal Task<bool> ShouldDraw(IDrawContext drawContext, ValidationResult result)
	{
		this.result = result;

		return TPL.Wrap(!this.result.IsValid);
	}

	/// <summary>
	/// Unlike the other overloads, the flag returned here says whether the validator reported a
	/// change, not whether the result is invalid.
	/// </summary>
	internal Task<Tuple<bool, Changed>> ShouldDraw_(IDrawContext drawContext, IGetState getState)
	{
		ValidationResult result;
		Changed changed;
		base.Validator().GetValidationResult(getState.ActiveCell, getState.Selection, getState.Sheet, out result, out changed);
		this.result = result;

		return TPL.Wrap(new Tuple<bool, Changed>(changed != null, changed));
	}

	internal override async Task<ValueBitmaps> GetValueBitmaps(IDrawContext drawContext, IGetState getState)
	{
		ValueBitmaps valueBitmaps = await TPL.Observe(drawContext, base.GetValueBitmaps(drawContext, getState));
		// Refresh happens only when Monitor() reports a change, so unchanged state costs no
		// redraw.
		if (await TPL.Observe(drawContext, this.Monitor().CheckChanged(drawContext)))
			this.Refresh();
		return valueBitmaps;
	}

	internal override async Task Draw(IDrawContext drawContext, IGetState getState, int borderBits)
	{
		if (borderBits >= 5)
		{
			await this.Host().Paint(drawContext, getState);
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

        internal override bool IsAlwaysVolatile(IGetState getState)
        {
            return (!this.RangePresenter().IsInteracting() || this.Flags().IsValidationDV()) && this.Flags().IsFormula();
        }

	internal override Task<ValueBitmaps> ExtractValues(IDrawContext drawContext, IGetState getState)
	{
            // The base task is returned as is; the decompression started below is not awaited here
            // and does not change it.
            Task<ValueBitmaps> valueBitmaps = TPL.Observe(base.ExtractValues(drawContext, getState));

            getState.SlowPath = true;

            TPL.Observe(this.DecompressValues(drawContext));

            return valueBitmaps;
        }

	internal override bool IsVolatile(IGetState getState)
	{
		return this.Flags().IsValidationDV() && this.Flags().IsFormula();
	}

	internal override Task DoClientRendererEvents(IDrawContext drawContext, bool force)
	{
		// Decompression is started and observed, but the returned task is already complete and
		// does not wait for it.
		TPL.Observe(this.DecompressValues(drawContext));
		return TPL.CompletedTask;
	}

	private HandlePosition Position
	{
		get { return result.Position; }
	}

	private void Init()
	{
		int left = 0;
		int top = 0;
		int right = 0;
		int bottom = 0;
		// Only the edges that the handle touches get offsets. TopRight sets right = OffsetX() and
		// top = OffsetY(), leaving left and bottom at 0. Top sets only top. Any position not
		// listed leaves all four at 0.
		switch (this.Position)
		{
			case HandlePosition.TopLeft:
				left = this.OffsetX();
				top = this.OffsetY();
				break;
			case HandlePosition.BottomRight:
				right = this.OffsetX();
				bottom = this.OffsetY();
				break;
			case HandlePosition.TopRight:
				right = this.OffsetX();
				top = this.OffsetY();
				break;
			case HandlePosition.BottomLeft:
				left = this.OffsetX();
				bottom = this.OffsetY();
				break;
			case HandlePosition.Top:
				top = this.OffsetY();
				break;
			case HandlePosition.Bottom:
				bottom = this.OffsetY();
				break;
			case HandlePosition.Left:
				left = this.OffsetX();
				break;
			case HandlePosition.Right:
				right = this.OffsetX();
				break;
		}
		this.Init(left, top, right, bottom, result);
	}

        /// <summary>
        /// Builds on the validation handler but reports that it is not dynamic and uses the SizeAll
        /// cursor.
        /// </summary>
        internal abstract class GuardedStep : ValidationInvalidHandler
        {
            internal GuardedStep(RangePresenter rangePresenter, IController controller)
                : base(rangePresenter, controller)
            {
            }

            internal override bool IsDynamic
            {
                get { return false; }
            }

            internal override CursorShape GetCursor(IGetState getState)
            {
                return CursorShape.SizeAll;
            }

            internal override Task<ValueBitmaps> GetValueBitmaps(IDrawContext drawContext, IGetState getState)
            {
                bool commit;
                // Only a Commit operation forwards to the base bitmaps. Preview and every other
                // kind return the completed null task.
                switch (getState.Operation)
                {
                    case IDrawContext.OperationKind.Preview:
                        commit = false;
                        break;
                    case IDrawContext.OperationKind.Commit:
                        commit = true;
                        break;
                    default:
                        commit = false;
                        break;
                }

                if (commit)
                    return base.GetValueBitmaps(drawContext, getState);

                return ValueBitmaps.CompletedNullTask;
            }
        }
}
