/// <summary>
/// Keeps two divider areas and an outlined cell range, and redraws them into a drawing context on
/// request. SetSplits fills each divider from the given positions and the view's first and last row
/// or column, or clears it to 智.grp; SetRange stores new endpoints. Render draws only for one pass
/// kind: it resets both shared layouts, draws divider lines, fills the divider bodies unless the
/// view is compact, outlines the range, then removes elements.
/// </summary>
internal class BorderRenderer : IRenderer
{
	private 繣 view;

	private BorderLayout borderLayout;

	private FillLayout fillLayout;

	private 智 verticalSplit;

	private 智 horizontalSplit;

	private 扞 rangeStart;

	private 扞 rangeEnd;

	internal BorderRenderer(繣 A_0)
	{
		view = A_0;
		borderLayout = new BorderLayout();
		fillLayout = new FillLayout();
	}

	internal bool HasRange
	{
		get
		{
			return !rangeStart.訧() && !rangeEnd.訧();
		}
	}

	internal bool HasHorizontalSplit
	{
		get
		{
			return !horizontalSplit.訧();
		}
	}

	internal bool HasVerticalSplit
	{
		get
		{
			return !verticalSplit.訧();
		}
	}

	internal int HorizontalSplitPosition
	{
		get
		{
			return horizontalSplit.遑();
		}
	}

	internal int VerticalSplitPosition
	{
		get
		{
			return verticalSplit.轊();
		}
	}

	internal bool SetRange(扞 A_0, 扞 A_1, int A_2, int A_3)
	{
		// If either endpoint is not 訧, both are adjusted with A_2 and A_3 before they are compared
		// with the stored ones.
		if (!A_0.訧() || !A_1.訧())
		{
			A_0.訧(A_2, A_3);
			A_1.訧(A_2, A_3);
		}
		// Both stored endpoints are replaced together when the check holds for either pair, and
		// true is returned only in that case.
		if (扞.訧(rangeStart, A_0) || 扞.訧(rangeEnd, A_1))
		{
			rangeStart = A_0;
			rangeEnd = A_1;
			return true;
		}
		return false;
	}

	internal void SetSplits(bool A_0, bool A_1, int A_2, int A_3, int A_4)
	{
		if (A_0)
		{
			horizontalSplit.轊(A_2);
			// The horizontal divider spans from the view's first column to its last, with A_4 as
			// its second coordinate.
			horizontalSplit.蹃(((琝)view).FirstColumn());
			horizontalSplit.贼(A_4);
			horizontalSplit.谵(((琝)view).LastColumn());
		}
		else
		{
			horizontalSplit = 智.grp;
		}
		if (A_1)
		{
			// The vertical divider shares A_4 with the horizontal one, so both end at the same
			// value.
			verticalSplit.轊(view.FirstRow());
			verticalSplit.蹃(A_3);
			verticalSplit.贼(((琝)view).LastRow());
			verticalSplit.谵(A_4);
		}
		else
		{
			verticalSplit = 智.grp;
		}
	}

	internal void Render(槗 A_0)
	{
		// Any pass other than 쭌.轊 returns before the context is touched.
		if (A_0.謮() != 쭌.轊)
		{
			return;
		}
		嘊 context = A_0.谵();
		訧(context, true);
		// Both layouts are reset here, so each Render starts from empty layouts.
		捥();
		bool compact = view.뾓();
		if (HasVerticalSplit)
		{
			int left = verticalSplit.鉟();
			int top = verticalSplit.酘();
			// Compact views draw one line per divider with the 䊅.鑭 pen; otherwise two edge lines
			// are drawn with the 䊅.謮 pen.
			if (compact)
			{
				int right = view.FirstColumn().贼();
				慗 pen = context.䧾(䊅.鑭);
				fillLayout.訧(context, pen, left, top, right, top);
			}
			else
			{
				int right = verticalSplit.贼();
				int bottom = verticalSplit.謮();
				慗 linePen = context.䧾(䊅.謮);
				fillLayout.訧(context, linePen, left, top, right, top);
				fillLayout.訧(context, linePen, left, bottom, right, bottom);
			}
		}
		if (HasHorizontalSplit)
		{
			int left = horizontalSplit.鉟();
			int top = horizontalSplit.酘();
			if (compact)
			{
				int bottom = view.FirstColumn().谵();
				慗 pen = context.䧾(䊅.鑭);
				fillLayout.訧(context, pen, left, top, left, bottom);
			}
			else
			{
				int right = horizontalSplit.贼();
				int bottom = horizontalSplit.謮();
				慗 linePen = context.䧾(䊅.謮);
				fillLayout.訧(context, linePen, left, top, left, bottom);
				fillLayout.訧(context, linePen, right, top, right, bottom);
			}
		}
		if (HasVerticalSplit && !compact)
		{
			Brush brush = context.䂿(䎌.遑);
			// The fill's top is raised by one and its far bound is lowered by one relative to the
			// divider's stored values.
			borderLayout.訧(context, brush, verticalSplit.鉟(), verticalSplit.酘() + 1, verticalSplit.遑(), verticalSplit.轊() - 1);
		}
		if (HasHorizontalSplit && !compact)
		{
			Brush brush = context.䂿(䎌.遑);
			borderLayout.訧(context, brush, horizontalSplit.鉟() + 1, horizontalSplit.酘(), horizontalSplit.遑() - 1, horizontalSplit.轊());
		}
		if (HasRange)
		{
			慗 rangePen = context.䧾(䊅.遑);
			fillLayout.訧(context, rangePen, rangeStart, rangeEnd);
		}
		RemoveElements(context, 䖚.謮);
		謮(context, true);
	}

	internal override void 捥()
	{
		borderLayout.Reset(0);
		fillLayout.Reset(0);
	}

	internal override void RemoveElements(嘊 A_0, 䖚 A_1)
	{
		borderLayout.RemoveUIElements(A_0, 䖚.謮);
		fillLayout.RemoveUIElements(A_0, 䖚.謮);
	}
}
