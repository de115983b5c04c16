/// <summary>
/// Drop-down button whose list is a ColorPickerList. Once CreateList has built that list, every
/// property and SetColorContext forward to it; before then colorList is null.
/// </summary>
internal class ColorPickerDropDown : DropDownButton<ColorItem>
{
    private ColorPickerList colorList;

    override internal ItemList<ColorItem> CreateList()
    {
        return colorList = new ColorPickerList();
    }

    internal ColorSpec SelectedColor
    {
        get { return colorList.SelectedColor; }
        set { colorList.SelectedColor = value; }
    }

    internal FillSpec SelectedFill
    {
        get { return colorList.SelectedFill; }
        set { colorList.SelectedFill = value; }
    }

    internal bool ShowAutomatic
    {
        get { return colorList.ShowAutomatic; }
        set { colorList.ShowAutomatic = value; }
    }

    internal bool ShowNone
    {
        get { return colorList.ShowNone; }
        set { colorList.ShowNone = value; }
    }

    internal ColorPickerList ColorList
    {
        get { return colorList; }
    }

    internal void SetColorContext(ColorContext colorContext, bool isFontColor)
    {
        colorList.SetColorContext(colorContext, isFontColor);
    }
}
