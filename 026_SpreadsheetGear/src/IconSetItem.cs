using System.Drawing;
using System.Text;
using 樫;

/// <summary>
/// Shows one IconSet in IconSetGridLayout. Its label comes from the enum name, and drawing places
/// each icon of the matching workbook icon set side by side in the cell. Through the 늀.謮 members it
/// reports centered alignment and the bounds last set by 賅, which updates them before each icon is
/// drawn.
/// </summary>
internal class IconSetItem : MenuItemBase, 늀.謮 {
	private IconSetGridLayout layout;

	private SpreadsheetGear.IconSet iconSet;

	private 智 iconBounds;

	internal IconSetItem(IconSetGridLayout A_0, int A_1, SpreadsheetGear.IconSet A_2)
		: base(A_1)
	{
		layout = A_0;
		iconSet = A_2;
	}

	internal SpreadsheetGear.IconSet GetIconSet()
	{
		return iconSet;
	}

	internal override string 设()
	{
		string text = GetIconSet().ToString();
		StringBuilder stringBuilder = new StringBuilder(text.Length);
		// Puts a space before every capital after the first character, so ThreeSymbols2 becomes
		// "Three Symbols2" and then loses its last character to give "Three Symbols"; FourCRV
		// becomes "Four C R V" and then "Four Ratings".
		for (int i = 0; i < text.Length; i++)
		{
			char c = text[i];
			if (i > 0 && char.IsUpper(c))
			{
				stringBuilder.Append(" ");
			}
			stringBuilder.Append(c);
		}
		switch (GetIconSet())
		{
		case SpreadsheetGear.IconSet.ThreeTrafficLights1:
		case SpreadsheetGear.IconSet.ThreeTrafficLights2:
		case SpreadsheetGear.IconSet.ThreeSymbols2:
			stringBuilder.Remove(stringBuilder.Length - 1, 1);
			break;
		case SpreadsheetGear.IconSet.FourCRV:
		case SpreadsheetGear.IconSet.FiveCRV:
			stringBuilder.Replace("C R V", "Ratings");
			break;
		}
		return stringBuilder.ToString();
	}

	internal override void 賅(嘊 A_0, Graphics A_1, 숱 A_2, Rectangle A_3, bool A_4, bool A_5)
	{
		if (A_0 == null)
		{
			return;
		}
		늀 obj = new 늀(this);
		SpreadsheetGear.IIconSet iIconSet = layout.GetIconSets()[GetIconSet()];
		int num = A_3.X + 1;
		int y = A_3.Y;
		// Each icon takes a fifth of the cell width, so a 100-pixel cell gives 20-pixel slots at
		// X+1, X+21 and X+41 for a three-icon set, and a five-icon set spans the width.
		int num2 = (int)((double)A_3.Width * 100.0 / 500.0);
		int height = A_3.Height;
		for (int i = 0; i < iIconSet.Count; i++)
		{
			SpreadsheetGear.Icon icon = (iIconSet[i] as IconHolder).谵();
			int num3 = (int)((double)height * 75.0 / 100.0) + A_0.鑭().鉟(24);
			// Updated before obj.訧 is called for this icon; 늀.謮.謮 returns whichever slot was set
			// last.
			SetIconBounds(new 智(num, y, num2, height));
			num += num2;
			((痣)obj).智();
			obj.訧(A_0, icon, num3);
			((痣)obj).轊(A_0);
		}
	}

	private 智 GetIconBounds()
	{
		return iconBounds;
	}

	private void SetIconBounds(智 A_0)
	{
		iconBounds = A_0;
	}

	SpreadsheetGear.HAlign 늀.謮.酘()
	{
		return SpreadsheetGear.HAlign.Center;
	}

	SpreadsheetGear.VAlign 늀.謮.鉟()
	{
		return SpreadsheetGear.VAlign.Center;
	}

	智 늀.謮.謮()
	{
		return GetIconBounds();
	}

	늀.訧 늀.謮.訧()
	{
		return default(늀.訧);
	}
}
