/*
 * Shows one entry of a color picker menu and holds its color as a ColorSpec, converting it to and
 * from a FillSpec through the layout's ColorContext. The Automatic, None and More Colors entries
 * are told apart by static checks on ColorItemLayout, and each is painted and converted in its own
 * way. Clicking the More Colors entry opens the system color dialog, preloaded with the selected
 * entry's resolved color, and stores the chosen color on this item.
 */
using System.Drawing;
using System.Windows.Forms;

internal class ColorItem : MenuItemBase
{
    private ColorItemLayout layout;
    private ColorSpec color = new ColorSpec(SpreadsheetGear.Colors.Empty);

    internal ColorItem(int id, ColorItemLayout layout) : base(id)
    {
        this.layout = layout;
    }

    internal ColorItem(int id, ColorItemLayout layout, ColorSpec color) : this(id, layout)
    {
        Color = color;
    }

    internal ColorItem(int id, ColorItemLayout layout, FillSpec fill) : this(id, layout)
    {
        Fill = fill;
    }

    override internal bool CanCheck
    {
        // The More Colors entry never shows a check state.
        get { return !ColorItemLayout.IsMoreColorsItem(this); }
    }

    internal ColorContext ColorContext
    {
        get { return layout.ColorContext; }
    }

    private bool IsFontColor
    {
        get { return layout.IsFontColor; }
    }

    override internal bool OnClick()
    {
        if (ColorItemLayout.IsMoreColorsItem(this))
        {
            ColorDialog colorDialog = new ColorDialog();
            ColorItem selectedItem = layout.SelectedItem;
            if (selectedItem != null && Palette != null)
                colorDialog.Color = SpreadsheetGear.Drawing.Color.GetDrawingColor(selectedItem.Color.Resolve(ColorContext));
            colorDialog.FullOpen = true;
            // Cancelling the dialog returns false and leaves the item's color unchanged.
            if (colorDialog.ShowDialog() != DialogResult.OK)
                return false;
            ColorSpec newColor = new ColorSpec(SpreadsheetGear.Drawing.Color.GetSpreadsheetGearColor(colorDialog.Color));
            // Highlighting is cleared only when the chosen color differs from the current one.
            if (!newColor.Equals(Color))
            {
                Color = newColor;
                base.SetHighlighted(false);
            }
            return true;
        }
        return base.OnClick();
    }

    internal ColorSpec Color
    {
        get { return color; }
        set { color = value; }
    }

    internal FillSpec Fill
    {
        get
        {
            // Automatic and None entries report their fixed fills whatever color they hold;
            // without a ColorContext any other entry falls back to None.
            if (ColorItemLayout.IsAutomaticItem(this))
                return FillSpec.Automatic;
            if (ColorItemLayout.IsNoneItem(this))
                return FillSpec.None;
            if (ColorContext != null)
                return color.ToFill(ColorContext);
            return FillSpec.None;
        }
        set { color = ToColor(value); }
    }

    internal ColorSpec ToColor(FillSpec fill)
    {
        // Without a ColorContext a fill cannot be resolved, so Transparent is stored instead.
        if (ColorContext == null)
            return new ColorSpec(SpreadsheetGear.Colors.Transparent);
        return fill.ToColor(ColorContext, IsFontColor);
    }

    override internal string Text
    {
        get
        {
            if (ColorContext == null)
                return string.Empty;
            return ColorItemLayout.GetColorName(this, ColorContext);
        }
    }

    override internal bool UsesInnerBounds
    {
        get { return false; }
    }

    internal ColorPalette Palette
    {
        get { return layout.Palette; }
    }

    override internal void Paint(Painter painter, Graphics graphics, MenuFont font, Rectangle bounds, bool asText, bool highlighted)
    {
        if (ColorItemLayout.IsAutomaticItem(this))
        {
            if (asText)
            {
                MenuText.Draw(graphics, font, FontStyle.Regular, bounds, "Automatic", highlighted, -1);
                return;
            }
            // As a swatch, Automatic is a window-colored box with a bold "A".
            graphics.FillRectangle(SystemBrushes.Window, bounds);
            MenuText.Draw(graphics, font, FontStyle.Bold, bounds, "A", highlighted, -1);
            return;
        }
        if (ColorItemLayout.IsNoneItem(this))
        {
            if (asText)
            {
                MenuText.Draw(graphics, font, FontStyle.Regular, bounds, "None", highlighted, -1);
                return;
            }
            // None is drawn as a window-colored box crossed by a red diagonal from bottom-left to
            // top-right, with no frame.
            graphics.FillRectangle(SystemBrushes.Window, bounds);
            using (Pen pen = new Pen(System.Drawing.Color.Red, 2f))
            {
                graphics.DrawLine(pen, bounds.X, bounds.Bottom - 1, bounds.Right - 1, bounds.Top);
            }
        }
        else
        {
            // Shown as text, the More Colors entry falls through to the swatch fill and frame
            // below.
            if (ColorItemLayout.IsMoreColorsItem(this) && !asText)
            {
                graphics.DrawImage(SpreadsheetGear.Windows.Forms.Properties.Resources.moreColors_Image, bounds);
                return;
            }
            if (Palette != null)
            {
                ColorSpec itemColor = Color;
                if (itemColor != null)
                {
                    using (SolidBrush brush = new SolidBrush(SpreadsheetGear.Drawing.Color.GetDrawingColor(itemColor.Resolve(ColorContext))))
                    {
                        graphics.FillRectangle(brush, bounds);
                    }
                }
            }
            DrawFrame(graphics, bounds, asText, highlighted);
        }
    }
}
