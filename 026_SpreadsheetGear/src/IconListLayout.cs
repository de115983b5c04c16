/// <summary>
/// Lays out a list of icons in up to six columns, showing at most 96 of them. When no list has been
/// set it shows green up, yellow side and red down arrows. 袩 wraps each shown icon in a
/// FilterTreeArgs with its index, 覰 places the cells and sizes the panel from ColumnCount and
/// RowCount, and 誷 moves between indexes inside that shape.
/// </summary>
internal class IconListLayout : ItemLayout<FilterTreeArgs> {
	private System.Collections.Generic.List<SpreadsheetGear.Icon> icons;

	private const int MaxColumns = 6;

	/// <summary>
	/// Icons past the 96th are left out of ItemCount, so 袩 and 覰 never see them.
	/// </summary>
	private const int MaxItems = 96;

	private SpreadsheetGear.IWorksheet worksheet;

	internal IconListLayout(ItemLayout<FilterTreeArgs>.IMetricsSource A_0)
		: base(A_0)
	{
	}

	internal int ColumnCount()
	{
		return System.Math.Min(ItemCount(), 6);
	}

	internal int ItemCount()
	{
		return System.Math.Min(GetIcons().Count, 96);
	}

	internal System.Collections.Generic.List<SpreadsheetGear.Icon> GetIcons()
	{
		// Created lazily, so passing null to SetIcons brings these three defaults back on the next
		// read.
		if (icons == null)
		{
			icons = new System.Collections.Generic.List<SpreadsheetGear.Icon>(3);
			icons.Add(SpreadsheetGear.Icon.GreenUpArrow);
			icons.Add(SpreadsheetGear.Icon.YellowSideArrow);
			icons.Add(SpreadsheetGear.Icon.RedDownArrow);
		}
		return icons;
	}

	internal void SetIcons(System.Collections.Generic.List<SpreadsheetGear.Icon> A_0)
	{
		icons = A_0;
		base.谵();
	}

	/// <summary>
	/// Rounds up, so a partial last row still counts. For example, 8 items in 6 columns give 2
	/// rows. An empty icon list makes ColumnCount 0 and gives 0 rows.
	/// </summary>
	internal int RowCount()
	{
		int num = ItemCount();
		int num2 = ColumnCount();
		if (num2 == 0)
		{
			return 0;
		}
		int num3 = num / num2;
		if (num % num2 > 0)
		{
			num3++;
		}
		return num3;
	}

	internal SpreadsheetGear.IWorksheet GetWorksheet()
	{
		return worksheet;
	}

	internal void SetWorksheet(SpreadsheetGear.IWorksheet A_0)
	{
		worksheet = A_0;
	}

	internal override 嘊 螢(System.Drawing.Graphics A_0, 숱 A_1)
	{
		if (GetWorksheet() != null)
		{
			return A_1.訧(A_0, GetWorksheet());
		}
		return base.螢(A_0, A_1);
	}

	internal override System.Collections.Generic.List<FilterTreeArgs> 袩()
	{
		System.Collections.Generic.List<FilterTreeArgs> list = new System.Collections.Generic.List<FilterTreeArgs>(ItemCount());
		for (int i = 0; i < ItemCount(); i++)
		{
			list.Add(new FilterTreeArgs(this, i, GetIcons()[i]));
		}
		return list;
	}

	internal override System.Drawing.Size 覰(숱 A_0)
	{
		int num = A_0.鑭();
		int num2 = A_0.謮();
		// Square cells of side num2 start at the margin num and wrap after ColumnCount cells. With
		// 8 icons, side 20 and margin 2 there are 6 columns and 2 rows, giving 6 * 20 + 4 = 124 by
		// 2 * 20 + 4 = 44.
		int num3 = num;
		int num4 = num;
		int num5 = 0;
		int num6 = 0;
		int num7 = ColumnCount();
		for (int i = 0; i < 轊().Count; i++)
		{
			((MenuItemBase)轊()[i]).訧(new System.Drawing.Rectangle(num3, num4, num2, num2));
			num3 += num2;
			num5++;
			if (num5 >= num7)
			{
				num5 = 0;
				num3 = num;
				num4 += num2;
				num6++;
			}
		}
		return new System.Drawing.Size(num2 * num7 + num * 2, num2 * RowCount() + num * 2);
	}

	internal override int 誷(int A_0, bool A_1, bool A_2)
	{
		A_0 = 쌸.訧(A_0, RowCount(), ColumnCount(), A_1, A_2);
		// A result of 쌸.訧 beyond the last item wraps to 0 when A_2 is set and otherwise stays on
		// the last item.
		int num = ItemCount() - 1;
		if (A_0 > num)
		{
			A_0 = (A_2 ? 0 : num);
		}
		return A_0;
	}
}
