/*
 * Lays out and describes a color picker grid. It has a row of ten theme colors, five rows of
 * lighter and darker variants of them, a row of ten standard colors, and Automatic, None and More
 * Colors buttons sharing the top label row. CreateItems builds the items in a fixed index order
 * that the other methods rely on, ComputeLayout assigns their pixel bounds, and SetColorContext
 * recomputes the shade rows from the current scheme. Keyboard navigation, label painting and text
 * descriptions all map between those indices and grid positions.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.CompilerServices;

internal class ColorPaletteLayout : ItemLayout<ColorPaletteItem>
{
	private const int columnCount = 10;

	private const int shadeRowCount = 5;

	private const int themeColorCount = 60;

	private const int standardColorsBase = 60;

	private const int standardColorCount = 10;

	private const int automaticItemIndex = 70;

	/// <summary>
	/// The button indices 70–72 follow the 60 theme items and the 10 standard items.
	/// </summary>
	private const int noneItemIndex = 71;

	private const int moreColorsItemIndex = 72;

	private const int standardLabelRow = 7;

	private const int themeColumnCount = 10;

	private const int moreColorsColumn = 9;

	private static readonly SpreadsheetGear.Themes.ColorSchemeIndex[] colorSchemeIndexes = new SpreadsheetGear.Themes.ColorSchemeIndex[10]
	{
		SpreadsheetGear.Themes.ColorSchemeIndex.Light1,
		SpreadsheetGear.Themes.ColorSchemeIndex.Dark1,
		SpreadsheetGear.Themes.ColorSchemeIndex.Light2,
		SpreadsheetGear.Themes.ColorSchemeIndex.Dark2,
		SpreadsheetGear.Themes.ColorSchemeIndex.Accent1,
		SpreadsheetGear.Themes.ColorSchemeIndex.Accent2,
		SpreadsheetGear.Themes.ColorSchemeIndex.Accent3,
		SpreadsheetGear.Themes.ColorSchemeIndex.Accent4,
		SpreadsheetGear.Themes.ColorSchemeIndex.Accent5,
		SpreadsheetGear.Themes.ColorSchemeIndex.Accent6
	};

	/// <summary>
	/// These are the tint tables, one per brightness band of a theme color, with one entry per
	/// shade row from top to bottom; positive values lighten and negative values darken.
	/// </summary>
	private static readonly float[] blackTints = new float[5] { 0.5f, 0.35f, 0.25f, 0.15f, 0.05f };

	private static readonly float[] darkTints = new float[5] { 0.9f, 0.75f, 0.5f, 0.25f, 0.1f };

	private static readonly float[] mediumTintsAndShades = new float[5] { 0.8f, 0.6f, 0.4f, -0.25f, -0.5f };

	private static readonly float[] lightShades = new float[5] { -0.1f, -0.25f, -0.5f, -0.75f, -0.9f };

	private static readonly float[] whiteShades = new float[5] { -0.05f, -0.15f, -0.25f, -0.35f, -0.5f };

	private static readonly SpreadsheetGear.Drawing.Color[] standardColors = new SpreadsheetGear.Drawing.Color[10]
	{
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, 192, 0, 0),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, byte.MaxValue, 0, 0),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, byte.MaxValue, 192, 0),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, byte.MaxValue, byte.MaxValue, 0),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, 146, 208, 80),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, 0, 176, 80),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, 0, 176, 240),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, 0, 112, 192),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, 0, 32, 96),
		SpreadsheetGear.Drawing.Color.FromArgb(byte.MaxValue, 112, 48, 160)
	};

	/// <summary>
	/// ComputeLayout sets these label rectangles and Paint and PositionButtons read them, so they
	/// stay empty until layout has run.
	/// </summary>
	private Rectangle themeLabelRectangle;

	private Rectangle standardLabelRectangle;

	private ColorContext colorContext;

	private bool colorOption;

	internal ColorPaletteLayout(ItemLayout<ColorPaletteItem>.IMetricsSource metricsSource)
		: base(metricsSource)
	{
	}

	internal override List<ColorPaletteItem> CreateItems()
	{
		// The resulting indices are 0–9 for the base theme colors and 10–59 for the shade rows,
		// which hold plain scheme colors until UpdateThemeShades adds transforms. Then come 60–69
		// for the standard colors, 70 for Automatic, 71 for None and 72 for More Colors, which has
		// no color.
		List<ColorPaletteItem> list = new List<ColorPaletteItem>(63);
		for (int i = -1; i < 5; i++)
		{
			for (int j = 0; j < 10; j++)
			{
				int index = (i + 1) * 10 + j;
				ColorValue color = new ColorValue(colorSchemeIndexes[j]);
				list.Add(new ColorPaletteItem(index, this, color));
			}
		}
		for (int k = 0; k < 10; k++)
		{
			int index2 = 60 + k;
			ColorValue color2 = new ColorValue((SpreadsheetGear.Color)standardColors[k]);
			list.Add(new ColorPaletteItem(index2, this, color2));
		}
		list.Add(new ColorPaletteItem(70, this, SpecialColors.Automatic));
		list.Add(new ColorPaletteItem(71, this, SpecialColors.None));
		list.Add(new ColorPaletteItem(72, this));
		return list;
	}

	internal override Size ComputeLayout(DpiMetrics metrics)
	{
		int spacing = metrics.Scale(4);
		int swatchSize = metrics.GetSwatchSize();
		// Each cell is a swatch plus a one-pixel gap, so the label spans ten cells minus the
		// trailing gap.
		int cellSize = swatchSize + 1;
		int labelWidth = cellSize * 10 - 1;
		themeLabelRectangle = new Rectangle(spacing, spacing, labelWidth, swatchSize);
		// The standard label sits below the theme label row, the base row and five shade rows
		// (seven cells), plus the top margin and the gap before the shades.
		standardLabelRectangle = new Rectangle(spacing, spacing * 2 + cellSize * 7, labelWidth, swatchSize);
		int y = spacing + cellSize;
		int itemIndex = 0;
		for (int i = -1; i < 5; i++)
		{
			int x = spacing;
			if (i == 0)
			{
				// Only the shade rows get an extra spacing gap that separates them from the base
				// row.
				y += spacing;
			}
			for (int j = 0; j < 10; j++)
			{
				base.GetItems()[itemIndex++].SetBounds(new Rectangle(x, y, swatchSize, swatchSize));
				x += cellSize;
			}
			y += cellSize;
		}
		// This skips one cell, which is left for the standard label row.
		y += cellSize;
		int standardX = spacing;
		for (int k = 0; k < 10; k++)
		{
			base.GetItems()[itemIndex++].SetBounds(new Rectangle(standardX, y, swatchSize, swatchSize));
			standardX += cellSize;
		}
		standardX = spacing;
		// All three buttons start in the first cell of the top label row; PositionButtons then
		// moves them to the right edge, with the button width as the cell size.
		int buttonY = (y = spacing);
		base.GetItems()[itemIndex++].SetBounds(new Rectangle(standardX, buttonY, swatchSize, swatchSize));
		base.GetItems()[itemIndex++].SetBounds(new Rectangle(standardX, buttonY, swatchSize, swatchSize));
		base.GetItems()[itemIndex++].SetBounds(new Rectangle(standardX, buttonY, swatchSize, swatchSize));
		this.PositionButtons();
		// The grid is nine cells high (label, base, five shades, label, standard) with three
		// spacings. For example, with swatch 13 and spacing 4 the cell is 14, giving a size of
		// 147×137.
		return new Size(cellSize * 10 + spacing * 2 - 1, cellSize * 9 + spacing * 3 - 1);
	}

	/// <summary>
	/// Rebuilds rows 1–5 of each column from that column's scheme color. Without a scheme it
	/// returns and leaves the current colors.
	/// </summary>
	private void UpdateThemeShades()
	{
		if (this.GetColorScheme() == null)
		{
			return;
		}
		for (int i = 0; i < 10; i++)
		{
			float[] array = null;
			Color drawingColor = SpreadsheetGear.Drawing.Color.GetDrawingColor(this.GetColorScheme().GetColor(colorSchemeIndexes[i])
				.RGB);
			float brightness = drawingColor.GetBrightness();
			// The bands are brightness exactly 0, below 0.2, below 0.8, below 1, and exactly 1.
			array = ((brightness == 0f) ? blackTints : ((brightness < 0.2) ? darkTints : ((brightness < 0.8) ? mediumTintsAndShades : ((brightness < 1f) ? lightShades : whiteShades))));
			for (int j = 0; j < 5; j++)
			{
				ColorPaletteItem item = base.GetItems()[10 * (j + 1) + i];
				ColorValue.Builder builder = new ColorValue.Builder(colorSchemeIndexes[i]);
				float value = array[j];
				// A negative value darkens through a single luminance modulation of 1+value, so
				// -0.25 gives 0.75. A positive value lightens with modulation 1-value plus offset
				// value, so 0.8 gives 0.2 and 0.8.
				if (value < 0f)
				{
					builder.AddTransform(new ColorValue.Transform(ColorValue.Transform.TransformType.LuminanceModulation, 1f + value));
				}
				else if (value > 0f)
				{
					builder.AddTransform(new ColorValue.Transform(ColorValue.Transform.TransformType.LuminanceModulation, 1f - value));
					builder.AddTransform(new ColorValue.Transform(ColorValue.Transform.TransformType.LuminanceOffset, value));
				}
				item.SetColor(builder.Build());
			}
		}
	}

	/// <summary>
	/// Reverses the transforms built by UpdateThemeShades. A lone modulation of 0.75 gives -0.25, a
	/// modulation plus offset gives the offset, and any other shape gives 0.
	/// </summary>
	private static double GetTintValue(ColorValue color)
	{
		if (color.GetTransformCount() == 1)
		{
			if (color.GetTransformType(0) == ColorValue.Transform.TransformType.LuminanceModulation)
			{
				return (double)color.GetTransformValue(0) - 1.0;
			}
		}
		else if (color.GetTransformCount() == 2 && color.GetTransformType(0) == ColorValue.Transform.TransformType.LuminanceModulation && color.GetTransformType(1) == ColorValue.Transform.TransformType.LuminanceOffset)
		{
			return color.GetTransformValue(1);
		}
		return 0.0;
	}

	/// <summary>
	/// When any button is visible, the item indices shift down by ten. This makes a virtual top row
	/// in which the visible buttons occupy the rightmost columns, and the step is taken on that
	/// eight-row grid before the result is mapped back to an item index.
	/// </summary>
	internal override int GetNextIndex(int index, bool horizontal, bool forward)
	{
		bool automaticVisible = this.GetAutomaticItem().IsVisible();
		bool noneVisible = this.GetNoneItem().IsVisible();
		bool moreColorsVisible = this.GetMoreColorsItem().IsVisible();
		if (automaticVisible || noneVisible || moreColorsVisible)
		{
			List<MenuItemBase> list = new List<MenuItemBase>();
			if (automaticVisible)
			{
				list.Add(this.GetAutomaticItem());
			}
			if (noneVisible)
			{
				list.Add(this.GetNoneItem());
			}
			if (moreColorsVisible)
			{
				list.Add(this.GetMoreColorsItem());
			}
			// For example, with None and More Colors visible, firstButtonColumn is 8. Item 71
			// becomes virtual 8, item 72 becomes 9, and item 0 becomes 10.
			int firstButtonColumn = 10 - list.Count;
			index += 10;
			for (int i = 0; i < list.Count; i++)
			{
				if (index == list[i].GetIndex() + 10)
				{
					index = firstButtonColumn + i;
				}
			}
			index = MenuDrawing.NavigateGrid(index, 8, 10, horizontal, forward);
			if (index >= 10)
			{
				return index - 10;
			}
			if (index >= firstButtonColumn)
			{
				return list[index - firstButtonColumn].GetIndex();
			}
			// The step landed on an empty cell of the button row. Vertical forward picks the first
			// visible button, horizontal forward returns the column, and the backward cases fall
			// through to a second step on the seven-row item grid; vertical backward starts that
			// step from 0.
			if (horizontal)
			{
				if (forward)
				{
					return index;
				}
			}
			else if (forward)
			{
				return list[0].GetIndex();
			}
			else
			{
				index = 0;
			}
		}
		return MenuDrawing.NavigateGrid(index, 7, 10, horizontal, forward);
	}

	internal override void Paint(Graphics graphics, DpiMetrics metrics, bool enabled)
	{
		int x = themeLabelRectangle.X;
		int lineEnd = themeLabelRectangle.Right;
		// The theme label's rule is capped against the Automatic and None buttons, which share its
		// row.
		if (this.IsAutomaticVisible())
		{
			lineEnd = Math.Min(lineEnd, this.GetAutomaticItem().GetLeft() - x - 1);
		}
		if (this.IsNoneVisible())
		{
			lineEnd = Math.Min(lineEnd, this.GetNoneItem().GetLeft() - x - 1);
		}
		this.DrawLabel(graphics, metrics, themeLabelRectangle, "Theme colors", lineEnd, enabled);
		this.DrawLabel(graphics, metrics, this.standardLabelRectangle, "Standard colors", this.standardLabelRectangle.Right, enabled);
		base.Paint(graphics, metrics, enabled);
	}

	/// <summary>
	/// Draws the text four unscaled pixels in from the left edge. A horizontal rule at mid-height
	/// runs from just left of the bounds to the text start, and a second one runs from the text end
	/// to lineEnd.
	/// </summary>
	private void DrawLabel(Graphics graphics, DpiMetrics metrics, Rectangle bounds, string text, int lineEnd, bool enabled)
	{
		int textLeft = bounds.X + 4;
		Size size = MenuDrawing.DrawText(graphics, metrics, FontStyle.Regular, bounds, text, enabled, textLeft);
		int end = textLeft;
		int start = bounds.X;
		start = start - 1;
		int lineY = bounds.Y + bounds.Height / 2;
		graphics.DrawLine(SystemPens.ControlDark, start, lineY, end, lineY);
		start = end + size.Width - 1;
		end = lineEnd;
		graphics.DrawLine(SystemPens.ControlDark, start, lineY, end, lineY);
	}

	[SpecialName]
	internal ColorContext GetColorContext()
	{
		return this.colorContext;
	}

	[SpecialName]
	internal ThemeColorScheme GetColorScheme()
	{
		if (this.GetColorContext() == null)
		{
			return null;
		}
		return this.GetColorContext().GetColorScheme();
	}

	[SpecialName]
	internal bool GetColorOption()
	{
		return this.colorOption;
	}

	/// <summary>
	/// The shade rows only reflect a scheme after this call, because it recomputes them at once.
	/// </summary>
	internal void SetColorContext(ColorContext context, bool option)
	{
		this.colorContext = context;
		this.colorOption = option;
		this.UpdateThemeShades();
	}

	[SpecialName]
	internal bool IsAutomaticVisible()
	{
		return this.GetAutomaticItem().IsVisible();
	}

	[SpecialName]
	internal void SetAutomaticVisible(bool visible)
	{
		this.GetAutomaticItem().SetVisible(visible);
		this.PositionButtons();
	}

	[SpecialName]
	internal bool IsNoneVisible()
	{
		return this.GetNoneItem().IsVisible();
	}

	[SpecialName]
	internal void SetNoneVisible(bool visible)
	{
		this.GetNoneItem().SetVisible(visible);
		this.PositionButtons();
	}

	[SpecialName]
	internal bool IsMoreColorsVisible()
	{
		return this.GetMoreColorsItem().IsVisible();
	}

	[SpecialName]
	internal void SetMoreColorsVisible(bool visible)
	{
		this.GetMoreColorsItem().SetVisible(visible);
		this.PositionButtons();
	}

	/// <summary>
	/// Right-aligns the visible buttons. More Colors stays in column 9, None moves one cell left
	/// only if More Colors is visible, and Automatic moves one cell left of None only if None is
	/// visible. With all three visible they sit in columns 7, 8 and 9; with only Automatic it takes
	/// column 9.
	/// </summary>
	private void PositionButtons()
	{
		int cellSize = this.GetMoreColorsItem().GetWidth() + 1;
		this.GetMoreColorsItem().SetLeft(themeLabelRectangle.X + cellSize * 9);
		this.GetNoneItem().SetLeft(this.GetMoreColorsItem().GetLeft() - (this.IsMoreColorsVisible() ? cellSize : 0));
		this.GetAutomaticItem().SetLeft(this.GetNoneItem().GetLeft() - (this.IsNoneVisible() ? cellSize : 0));
	}

	[SpecialName]
	private ColorPaletteItem GetAutomaticItem()
	{
		return base.GetItems()[70];
	}

	[SpecialName]
	private ColorPaletteItem GetNoneItem()
	{
		return base.GetItems()[71];
	}

	[SpecialName]
	private ColorPaletteItem GetMoreColorsItem()
	{
		return base.GetItems()[72];
	}

	public static bool IsAutomaticItem(ColorPaletteItem item)
	{
		return item.GetIndex() == 70;
	}

	public static bool IsNoneItem(ColorPaletteItem item)
	{
		return item.GetIndex() == 71;
	}

	public static bool IsMoreColorsItem(ColorPaletteItem item)
	{
		return item.GetIndex() == 72;
	}

	/// <summary>
	/// This is a red-mean weighted squared RGB distance that ignores alpha; it is zero only for
	/// equal RGB. For example, black against (255,0,0) gives a meanRed of 127 and a distance of
	/// 639·65025&gt;&gt;8 = 162308.
	/// </summary>
	internal static int ColorDistance(Color first, Color second)
	{
		int meanRed = first.R + second.R >> 1;
		int red = first.R - second.R;
		int green = first.G - second.G;
		int blue = first.B - second.B;
		return ((512 + meanRed) * red * red >> 8) + 4 * green * green + ((767 - meanRed) * blue * blue >> 8);
	}

	/// <summary>
	/// A non-system known color is returned as is. Otherwise every opaque, non-system known color
	/// is scanned starting from Black; only a strictly smaller distance replaces the best, so the
	/// earlier enum value wins ties, and an exact match ends the scan.
	/// </summary>
	internal static KnownColor FindNearestKnownColor(Color color)
	{
		if (color.IsKnownColor && !color.IsSystemColor)
		{
			return color.ToKnownColor();
		}
		KnownColor knownColor = KnownColor.Black;
		int bestDistance = ColorDistance(color, Color.FromKnownColor(knownColor));
		if (bestDistance != 0)
		{
			foreach (KnownColor value in Enum.GetValues(typeof(KnownColor)))
			{
				Color candidate = Color.FromKnownColor(value);
				if (!candidate.IsSystemColor && !candidate.IsEmpty && candidate.A != 0)
				{
					int distance = ColorDistance(color, candidate);
					if (distance < bestDistance)
					{
						knownColor = value;
						bestDistance = distance;
						if (bestDistance == 0)
						{
							break;
						}
					}
				}
			}
		}
		return knownColor;
	}

	/// <summary>
	/// Walks from the end so that each insertion shifts only positions already visited. For
	/// example, "DarkSlateBlue" becomes "Dark Slate Blue"; the first character never gets a space.
	/// </summary>
	private static string SplitWords(string text)
	{
		int position = text.Length;
		while (position-- > 1)
		{
			if (char.IsUpper(text[position]) && !char.IsUpper(text[position - 1]))
			{
				text = text.Insert(position, " ");
			}
		}
		return text;
	}

	/// <summary>
	/// Returns an empty string whenever the context has no scheme, even for the buttons. Theme
	/// items are named after the nearest known color of their untransformed scheme color plus the
	/// column's theme name, and shade rows also get Darker or Lighter with a percentage.
	/// </summary>
	internal static string GetItemDescription(ColorPaletteItem item, ColorContext context)
	{
		ThemeColorScheme scheme = context.GetColorScheme();
		if (scheme == null)
		{
			return string.Empty;
		}
		if (IsAutomaticItem(item))
		{
			return "Automatic";
		}
		if (IsNoneItem(item))
		{
			return "None";
		}
		if (IsMoreColorsItem(item))
		{
			return "More Colors...";
		}
		ColorValue color = item.GetColor();
		if (item.GetIndex() < 60)
		{
			string text = SplitWords(FindNearestKnownColor(SpreadsheetGear.Drawing.Color.GetDrawingColor(scheme.GetColor(color.GetSchemeIndex()).RGB)).ToString());
			text = text + ", " + MenuDrawing.ThemeColorNames[item.GetIndex() % 10];
			if (item.GetIndex() >= 10)
			{
				double tint = GetTintValue(color);
				// Rounds half away from zero. For example, -0.25 gives -25.5, which truncates to
				// -25 and yields "Darker 25%".
				int percent = (int)(tint * 100.0 + 0.5 * (double)Math.Sign(tint));
				if (percent < 0)
				{
					text = text + ", " + string.Format("Darker {0}%", -percent);
				}
				else if (percent > 0)
				{
					text = text + ", " + string.Format("Lighter {0}%", percent);
				}
			}
			return text;
		}
		return SplitWords(FindNearestKnownColor(SpreadsheetGear.Drawing.Color.GetDrawingColor(color.Resolve(context))).ToString());
	}

	/// <summary>
	/// Accepts only theme colors: with no transforms the tint is 0. One modulation in [0,1] gives a
	/// tint of modulation−1, while modulation plus offset is accepted only as the lighten pair from
	/// UpdateThemeShades. Any other shape returns false.
	/// </summary>
	internal static bool TryGetTint(ColorValue color, out float tint)
	{
		tint = 0f;
		if (color.GetKind() != ColorValue.ColorKind.Theme)
		{
			return false;
		}
		if (color.HasTransforms())
		{
			switch (color.GetTransformCount())
			{
			case 1:
			{
				if (color.GetTransformType(0) != ColorValue.Transform.TransformType.LuminanceModulation)
				{
					return false;
				}
				float modulation = color.GetTransformValue(0);
				if (modulation < 0f || modulation > 1f)
				{
					return false;
				}
				tint = (int)((modulation - 1f) * 100000f + 0.5) / 100000f;
				break;
			}
			case 2:
			{
				if (color.GetTransformType(0) != ColorValue.Transform.TransformType.LuminanceModulation || color.GetTransformType(1) != ColorValue.Transform.TransformType.LuminanceOffset)
				{
					return false;
				}
				float modulation2 = color.GetTransformValue(0);
				if (modulation2 < 0f || modulation2 > 1f)
				{
					return false;
				}
				float offset = color.GetTransformValue(1);
				// The offset must equal 1−modulation when both are scaled to 100000ths.
				if ((int)((1f - modulation2) * 100000f + 0.5) != (int)(offset * 100000f + 0.5))
				{
					return false;
				}
				tint = offset;
				break;
			}
			default:
				return false;
			}
		}
		return true;
	}
}
