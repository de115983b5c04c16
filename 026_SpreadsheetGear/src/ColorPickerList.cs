/*
 * Picker list that selects color entries by color or by fill and lays them out through a
 * ColorItemLayout. That layout, created in CreateLayout, supplies the color context and the
 * Automatic, None and More Colors switches. The setters walk the items once through SelectWhere
 * and select only the first match. When no listed entry matches, the More Colors entry takes the
 * value and is selected, and OnCustomColorSelected is then raised.
 */
using System;

internal class ColorPickerList : ItemList<ColorItem>
{
    private ColorItemLayout layout;

    override internal ItemLayout<ColorItem> CreateLayout()
    {
        return layout = new ColorItemLayout(this);
    }

    internal ColorContext ColorContext
    {
        get { return layout.ColorContext; }
    }

    internal bool IsFontColor
    {
        get { return layout.IsFontColor; }
    }

    internal void SetColorContext(ColorContext colorContext, bool isFontColor)
    {
        // Nothing changes and no repaint is requested unless the context or the font-color flag
        // differs.
        if (ColorContext != colorContext || layout.IsFontColor != isFontColor)
        {
            layout.SetColorContext(colorContext, isFontColor);
            Invalidate();
        }
    }

    internal ColorSpec SelectedColor
    {
        get
        {
            ColorItem item = SelectedItem;
            // With nothing selected, the empty color is returned.
            if (item == null)
                return new ColorSpec(SpreadsheetGear.Colors.Empty);
            return item.Color;
        }
        set
        {
            bool found = false;
            bool customSelected = false;
            base.SelectWhere(item =>
            {
                bool matches = false;
                bool isMoreColors = ColorItemLayout.IsMoreColorsItem(item);
                if (item.IsSelectable | isMoreColors)
                {
                    if (isMoreColors)
                        item.Color = value;
                    matches = !found && ColorsEqual(item.Color, value);
                    if (isMoreColors & matches)
                        customSelected = true;
                }
                // found stops any later item from also matching, so at most one item is selected.
                found |= matches;
                return matches;
            });
            if (customSelected)
                OnCustomColorSelected();
        }
    }

    private bool ColorsEqual(ColorSpec color1, ColorSpec color2)
    {
        // Gradient stops are compared separately, with positions rounded to two decimals;
        // positions 0.333 and 0.334 both round to 0.33 and count as equal.
        if (!color1.EqualsIgnoringStops(color2))
            return false;
        return ColorComparisonHelper.ListsEqual<ColorSpec.Stop>(color1.Stops, color2.Stops,
            (stop1, stop2) => stop1.Color == stop2.Color && Math.Round(stop1.Position, 2) == Math.Round(stop2.Position, 2));
    }

    internal FillSpec SelectedFill
    {
        get
        {
            ColorItem item = SelectedItem;
            if (item == null)
                return FillSpec.FromColor(SpreadsheetGear.Colors.Empty, IsFontColor);
            return item.Fill;
        }
        set
        {
            bool found = false;
            bool customSelected = false;
            base.SelectWhere(item =>
            {
                bool matches = false;
                bool isMoreColors = ColorItemLayout.IsMoreColorsItem(item);
                bool isAutomatic = ColorItemLayout.IsAutomaticItem(item);
                bool isNone = ColorItemLayout.IsNoneItem(item);
                if (item.IsSelectable | isMoreColors)
                {
                    // Each item resolves the fill through its own context, giving Transparent when
                    // that context is null.
                    ColorSpec color = item.ToColor(value);
                    if (isMoreColors)
                        item.Color = color;
                    // Automatic and None entries match on the fill's flags alone; every other
                    // entry compares converted colors.
                    matches = !found && ((isAutomatic && value.IsAutomatic) || (isNone && value.IsNone) || ColorsEqual(item.Color, color));
                    if (isMoreColors & matches)
                        customSelected = true;
                }
                found |= matches;
                return matches;
            });
            if (customSelected)
                OnCustomColorSelected();
        }
    }

    internal bool ShowAutomatic
    {
        get { return layout.ShowAutomatic; }
        set { layout.ShowAutomatic = value; }
    }

    internal bool ShowNone
    {
        get { return layout.ShowNone; }
        set { layout.ShowNone = value; }
    }

    internal bool ShowMoreColors
    {
        get { return layout.ShowMoreColors; }
        set { layout.ShowMoreColors = value; }
    }

    private ColorItem SelectedItem
    {
        get { return CurrentItem; }
    }
}
