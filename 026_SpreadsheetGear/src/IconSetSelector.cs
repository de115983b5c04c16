/// <summary>
/// Selects one IconSetItem from the IconSetGridLayout it creates in 薔, forwarding the worksheet to
/// that layout. Reading the set reports Custom when nothing is selected; setting it hands base.訧 a
/// predicate matching the requested IconSet.
/// </summary>
internal class IconSetSelector : 鹠<IconSetItem> {
	private IconSetGridLayout layout;

	internal override ItemLayout<IconSetItem> 薔()
	{
		return layout = new IconSetGridLayout(this);
	}

	internal SpreadsheetGear.IWorksheet GetWorksheet()
	{
		return layout.GetWorksheet();
	}

	internal void SetWorksheet(SpreadsheetGear.IWorksheet A_0)
	{
		if (GetWorksheet() != A_0)
		{
			layout.SetWorksheet(A_0);
			Invalidate();
		}
	}

	internal SpreadsheetGear.IconSet GetIconSet()
	{
		IconSetItem item = GetSelectedItem();
		if (item == null)
		{
			return SpreadsheetGear.IconSet.Custom;
		}
		return item.GetIconSet();
	}

	internal void SetIconSet(SpreadsheetGear.IconSet A_0)
	{
		IconSetMatcher matcher = new IconSetMatcher();
		matcher.Target = A_0;
		base.訧(new System.Predicate<IconSetItem>(matcher.Matches));
	}

	private IconSetItem GetSelectedItem()
	{
		return this.骗();
	}

	/// <summary>
	/// Holds the target so the predicate can compare each item's IconSet with it.
	/// </summary>
	private sealed class IconSetMatcher {
		public SpreadsheetGear.IconSet Target;

		internal bool Matches(IconSetItem A_0)
		{
			return A_0.GetIconSet() == Target;
		}
	}
}
