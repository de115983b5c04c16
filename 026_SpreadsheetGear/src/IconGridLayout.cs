/// <summary>
/// Lays out a fixed picker of 53 icons on an eight-by-eight grid. 袩 creates one bq per index, 覰
/// gives each a rectangle and returns the panel size, and 誷 turns an index plus two flags into the
/// next index. Index 0 holds Icon.None and spans the whole top row, so indexes 1 to 52 fill the
/// seven rows below. 螢 takes the worksheet drawing path only when a worksheet is set and its
/// workbook returns icon sets; otherwise it uses the base drawing.
/// </summary>
internal class IconGridLayout : ItemLayout<bq> {
	private const int GridColumns = 8;

	private const int GridRows = 8;

	/// <summary>
	/// The list holds 53 entries although the grid has 64 cells: the wide first item takes eight of
	/// them and the last row holds only four icons.
	/// </summary>
	private const int IconTotal = 53;

	private SpreadsheetGear.IWorksheet worksheet;

	internal IconGridLayout(ItemLayout<bq>.IMetricsSource A_0)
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

	internal override System.Collections.Generic.List<bq> 袩()
	{
		// Each bq gets its position i and the Icon picked for it below, in the order the grid
		// shows them row by row.
		System.Collections.Generic.List<bq> list = new System.Collections.Generic.List<bq>(53);
		for (int i = 0; i < 53; i++)
		{
			SpreadsheetGear.Icon icon;
			switch (i)
			{
			case 0:
				icon = SpreadsheetGear.Icon.None;
				break;
			case 1:
				icon = SpreadsheetGear.Icon.RedDownArrow;
				break;
			case 2:
				icon = SpreadsheetGear.Icon.YellowDownInclineArrow;
				break;
			case 3:
				icon = SpreadsheetGear.Icon.YellowSideArrow;
				break;
			case 4:
				icon = SpreadsheetGear.Icon.YellowUpInclineArrow;
				break;
			case 5:
				icon = SpreadsheetGear.Icon.GreenUpArrow;
				break;
			case 6:
				icon = SpreadsheetGear.Icon.RedTrafficLight;
				break;
			case 7:
				icon = SpreadsheetGear.Icon.YellowTrafficLight;
				break;
			case 8:
				icon = SpreadsheetGear.Icon.GreenTrafficLight;
				break;
			case 9:
				icon = SpreadsheetGear.Icon.GrayDownArrow;
				break;
			case 10:
				icon = SpreadsheetGear.Icon.GrayDownInclineArrow;
				break;
			case 11:
				icon = SpreadsheetGear.Icon.GraySideArrow;
				break;
			case 12:
				icon = SpreadsheetGear.Icon.GrayUpInclineArrow;
				break;
			case 13:
				icon = SpreadsheetGear.Icon.GrayUpArrow;
				break;
			case 14:
				icon = SpreadsheetGear.Icon.RedDownTriangle;
				break;
			case 15:
				icon = SpreadsheetGear.Icon.YellowDash;
				break;
			case 16:
				icon = SpreadsheetGear.Icon.GreenUpTriangle;
				break;
			case 17:
				icon = SpreadsheetGear.Icon.RedDiamond;
				break;
			case 18:
				icon = SpreadsheetGear.Icon.YellowTriangle;
				break;
			case 19:
				icon = SpreadsheetGear.Icon.RedCrossSymbol;
				break;
			case 20:
				icon = SpreadsheetGear.Icon.YellowExclamationSymbol;
				break;
			case 21:
				icon = SpreadsheetGear.Icon.GreenCheckSymbol;
				break;
			case 22:
				icon = SpreadsheetGear.Icon.RedCross;
				break;
			case 23:
				icon = SpreadsheetGear.Icon.YellowExclamation;
				break;
			case 24:
				icon = SpreadsheetGear.Icon.GreenCheck;
				break;
			case 25:
				icon = SpreadsheetGear.Icon.BlackCircle;
				break;
			case 26:
				icon = SpreadsheetGear.Icon.GrayCircle;
				break;
			case 27:
				icon = SpreadsheetGear.Icon.PinkCircle;
				break;
			case 28:
				icon = SpreadsheetGear.Icon.RedCircle;
				break;
			case 29:
				icon = SpreadsheetGear.Icon.BlackCircleWithBorder;
				break;
			case 30:
				icon = SpreadsheetGear.Icon.RedCircleWithBorder;
				break;
			case 31:
				icon = SpreadsheetGear.Icon.YellowCircle;
				break;
			case 32:
				icon = SpreadsheetGear.Icon.GreenCircle;
				break;
			case 33:
				icon = SpreadsheetGear.Icon.ZeroBars;
				break;
			case 34:
				icon = SpreadsheetGear.Icon.OneBar;
				break;
			case 35:
				icon = SpreadsheetGear.Icon.TwoBars;
				break;
			case 36:
				icon = SpreadsheetGear.Icon.ThreeBars;
				break;
			case 37:
				icon = SpreadsheetGear.Icon.FourBars;
				break;
			case 38:
				icon = SpreadsheetGear.Icon.SilverStar;
				break;
			case 39:
				icon = SpreadsheetGear.Icon.HalfGoldStar;
				break;
			case 40:
				icon = SpreadsheetGear.Icon.GoldStar;
				break;
			case 41:
				icon = SpreadsheetGear.Icon.RedFlag;
				break;
			case 42:
				icon = SpreadsheetGear.Icon.YellowFlag;
				break;
			case 43:
				icon = SpreadsheetGear.Icon.GreenFlag;
				break;
			case 44:
				icon = SpreadsheetGear.Icon.ZeroFilledBoxes;
				break;
			case 45:
				icon = SpreadsheetGear.Icon.OneFilledBox;
				break;
			case 46:
				icon = SpreadsheetGear.Icon.TwoFilledBoxes;
				break;
			case 47:
				icon = SpreadsheetGear.Icon.ThreeFilledBoxes;
				break;
			case 48:
				icon = SpreadsheetGear.Icon.FourFilledBoxes;
				break;
			case 49:
				icon = SpreadsheetGear.Icon.WhiteCircleAllWhiteQuarters;
				break;
			case 50:
				icon = SpreadsheetGear.Icon.CircleWithThreeWhiteQuarters;
				break;
			case 51:
				icon = SpreadsheetGear.Icon.CircleWithTwoWhiteQuarters;
				break;
			case 52:
				icon = SpreadsheetGear.Icon.CircleWithOneWhiteQuarter;
				break;
			default:
				icon = (SpreadsheetGear.Icon)i;
				break;
			}
			list.Add(new bq(this, i, icon));
		}
		return list;
	}

	internal override System.Drawing.Size 覰(숱 A_0)
	{
		int num = A_0.鑭();
		int num2 = A_0.謮();
		int num3 = num;
		int num4 = num;
		int num5 = 0;
		int num6 = 0;
		// Cells are squares of side num2 placed from the margin num. Item 0 is eight cells wide
		// and forces num5 to 8, so the increment ends its row at once; with margin 2 and side 20,
		// item 1 lands at (2, 22), item 8 at (142, 22) and item 9 wraps to (2, 42).
		for (int i = 0; i < 遑(); i++)
		{
			int width = num2;
			int height = num2;
			if (i == 0)
			{
				width *= 8;
				num5 = 8;
			}
			((MenuItemBase)轊()[i]).訧(new System.Drawing.Rectangle(num3, num4, width, height));
			num5++;
			if (num5 >= 8)
			{
				num5 = 0;
				num3 = num;
				num4 += num2;
				num6++;
			}
			else
			{
				num3 += num2;
			}
		}
		// The size is fixed at eight cells each way plus the margin on both sides, for example 20
		// * 8 + 2 * 2 = 164 square, whatever the item count.
		return new System.Drawing.Size(num2 * 8 + num * 2, num2 * 8 + num * 2);
	}

	internal bool HasIconSets()
	{
		return GetIconSets() != null;
	}

	/// <summary>
	/// Null until SetWorksheet receives a worksheet, which keeps HasIconSets false and sends 螢 to
	/// the base drawing.
	/// </summary>
	internal SpreadsheetGear.IIconSets GetIconSets()
	{
		if (GetWorksheet() == null)
		{
			return null;
		}
		// The cast to ISheet reaches the Workbook, whose IconSets collection is returned.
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

	/// <summary>
	/// From index 0, A_2 leads to 1 when A_1 is false and to 4 when it is true; without A_2 it goes
	/// to the last index, 52. Other indexes go through 쌸.訧 on an 8 by 8 grid, and any result past
	/// 52 becomes 0.
	/// </summary>
	internal override int 誷(int A_0, bool A_1, bool A_2)
	{
		int num = 52;
		if (A_0 == 0)
		{
			if (A_2)
			{
				if (!A_1)
				{
					return 1;
				}
				return 4;
			}
			return num;
		}
		int num2 = 쌸.訧(A_0, 8, 8, A_1, A_2);
		if (num2 > num)
		{
			num2 = 0;
		}
		return num2;
	}
}
