/// <summary>
/// Lays out the 20 built-in icon sets as a picker of two columns and ten rows. 袩 pairs each index
/// with an IconSet, 覰 gives each item a rectangle of the metrics' width 贼 and height 谵, and 誷
/// passes navigation straight to 쌸.訧 with the ten-by-two shape. 螢 takes the worksheet drawing path
/// only when the assigned worksheet's workbook returns icon sets, the same collection IconSetItem
/// reads when drawing.
/// </summary>
internal class IconSetGridLayout : ItemLayout<IconSetItem> {
	private const int GridRows = 10;

	private const int GridColumns = 2;

	private SpreadsheetGear.IWorksheet worksheet;

	internal IconSetGridLayout(ItemLayout<IconSetItem>.IMetricsSource A_0)
		: base(A_0)
	{
	}

	internal override 嘊 螢(System.Drawing.Graphics A_0, 숱 A_1)
	{
		if (HasIconSets())
		{
			return A_1.訧(A_0, GetWorksheet());
		}
		return base.螢(A_0, A_1);
	}

	internal override System.Collections.Generic.List<IconSetItem> 袩()
	{
		// Twenty equals GridRows times GridColumns; index 0 falls to the default branch and gets
		// ThreeArrows.
		int num = 20;
		System.Collections.Generic.List<IconSetItem> list = new System.Collections.Generic.List<IconSetItem>(num);
		for (int i = 0; i < num; i++)
		{
			SpreadsheetGear.IconSet icon;
			switch (i)
			{
			default:
				icon = SpreadsheetGear.IconSet.ThreeArrows;
				break;
			case 1:
				icon = SpreadsheetGear.IconSet.ThreeArrowsGray;
				break;
			case 2:
				icon = SpreadsheetGear.IconSet.ThreeTrafficLights1;
				break;
			case 3:
				icon = SpreadsheetGear.IconSet.ThreeTrafficLights2;
				break;
			case 4:
				icon = SpreadsheetGear.IconSet.ThreeSigns;
				break;
			case 5:
				icon = SpreadsheetGear.IconSet.ThreeTriangles;
				break;
			case 6:
				icon = SpreadsheetGear.IconSet.ThreeSymbols;
				break;
			case 7:
				icon = SpreadsheetGear.IconSet.ThreeSymbols2;
				break;
			case 8:
				icon = SpreadsheetGear.IconSet.ThreeFlags;
				break;
			case 9:
				icon = SpreadsheetGear.IconSet.ThreeStars;
				break;
			case 10:
				icon = SpreadsheetGear.IconSet.FourArrows;
				break;
			case 11:
				icon = SpreadsheetGear.IconSet.FourArrowsGray;
				break;
			case 12:
				icon = SpreadsheetGear.IconSet.FourTrafficLights;
				break;
			case 13:
				icon = SpreadsheetGear.IconSet.FourRedToBlack;
				break;
			case 14:
				icon = SpreadsheetGear.IconSet.FourCRV;
				break;
			case 15:
				icon = SpreadsheetGear.IconSet.FiveCRV;
				break;
			case 16:
				icon = SpreadsheetGear.IconSet.FiveArrows;
				break;
			case 17:
				icon = SpreadsheetGear.IconSet.FiveArrowsGray;
				break;
			case 18:
				icon = SpreadsheetGear.IconSet.FiveQuarters;
				break;
			case 19:
				icon = SpreadsheetGear.IconSet.FiveBoxes;
				break;
			}
			list.Add(new IconSetItem(this, i, icon));
		}
		return list;
	}

	internal override System.Drawing.Size 覰(숱 A_0)
	{
		int num = A_0.鑭();
		int num2 = A_0.贼();
		int num3 = A_0.谵();
		int num4 = num;
		int num5 = num;
		int num6 = 0;
		int num7 = 0;
		// Two items per row, so with margin 2 and a 60 by 18 cell, item 0 sits at (2, 2), item 1
		// at (62, 2) and item 2 wraps to (2, 20).
		for (int i = 0; i < 遑(); i++)
		{
			((MenuItemBase)轊()[i]).訧(new System.Drawing.Rectangle(num4, num5, num2, num3));
			num4 += num2;
			num6++;
			if (num6 >= 2)
			{
				num6 = 0;
				num4 = num;
				num5 += num3;
				num7++;
			}
		}
		// The height is always ten rows plus both margins, whatever the item count: 60 * 2 + 4 =
		// 124 by 18 * 10 + 4 = 184 for the example above.
		return new System.Drawing.Size(num2 * 2 + num * 2, num3 * 10 + num * 2);
	}

	internal bool HasIconSets()
	{
		return GetIconSets() != null;
	}

	internal SpreadsheetGear.IIconSets GetIconSets()
	{
		if (GetWorksheet() == null)
		{
			return null;
		}
		return ((SpreadsheetGear.ISheet)GetWorksheet()).Workbook.IconSets;
	}

	internal SpreadsheetGear.IWorksheet GetWorksheet()
	{
		return worksheet;
	}

	internal void SetWorksheet(SpreadsheetGear.IWorksheet A_0)
	{
		worksheet = A_0;
	}

	internal override int 誷(int A_0, bool A_1, bool A_2)
	{
		// No range check follows; the result of 쌸.訧 is returned as is.
		return 쌸.訧(A_0, 10, 2, A_1, A_2);
	}
}
