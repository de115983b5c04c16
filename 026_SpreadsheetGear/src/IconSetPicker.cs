/// <summary>
/// Wraps an IconSetSelector created in 蚛 and forwards worksheet and icon-set calls to it,
/// invalidating only when the worksheet actually changes. When the selection reads as Custom it
/// draws the word "Custom" instead of the base drawing.
/// </summary>
internal class IconSetPicker : 齧<IconSetItem> {
	private IconSetSelector selector;

	internal override bool 숱()
	{
		return true;
	}

	internal override 鹠<IconSetItem> 蚛()
	{
		// The field is filled only here, so the accessors below need 蚛 to have run first.
		return selector = new IconSetSelector();
	}

	internal IconSetSelector GetSelector()
	{
		return selector;
	}

	internal SpreadsheetGear.IWorksheet GetWorksheet()
	{
		return selector.GetWorksheet();
	}

	internal void SetWorksheet(SpreadsheetGear.IWorksheet A_0)
	{
		if (GetWorksheet() != A_0)
		{
			selector.SetWorksheet(A_0);
			Invalidate();
		}
	}

	internal SpreadsheetGear.IconSet GetIconSet()
	{
		return GetSelector().GetIconSet();
	}

	internal void SetIconSet(SpreadsheetGear.IconSet A_0)
	{
		GetSelector().SetIconSet(A_0);
	}

	internal override void 쌸(System.Drawing.Graphics A_0, 숱 A_1, System.Drawing.Rectangle A_2, bool A_3)
	{
		if (GetIconSet() == SpreadsheetGear.IconSet.Custom)
		{
			global::쌸.訧(A_0, A_1, System.Drawing.FontStyle.Regular, A_2, "Custom", A_3, -1);
		}
		else
		{
			base.쌸(A_0, A_1, A_2, A_3);
		}
	}
}
