/*
 * A picker control whose items are AutoShapeItems drawn from one ShapeProvider. ShapeGroup and
 * each item read from that same provider. SelectedShapeType gives the selected item's type, or the
 * NoShape sentinel when nothing is selected. Setting SelectedShapeType selects by matching
 * ShapeType.
 */
using System.Windows.Forms;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Windows.Forms;
using SpreadsheetGear.Shapes;
using SpreadsheetGear.Drawing;

internal class AutoShapePicker : ItemPicker<AutoShapeItem>
{
    #region Private Members

    /// <summary>
    /// Sentinel meaning no selection; AutoShapeDialog compares against it as well.
    /// </summary>
    internal const AutoShapeType NoShape = (AutoShapeType)(-2);

    private ShapeProvider shapeProvider;

    #endregion

    #region Constructor

    public AutoShapePicker()
    {
    }

    #endregion

    #region Internal Methods

    /// <summary>
    /// The provider returned as the layout is also kept in shapeProvider, so ShapeGroup and the
    /// items use the same list.
    /// </summary>
    internal override ItemLayout<AutoShapeItem> CreateLayout()
    {
        // Every AutoShapePicker needs access to the list of shapes (and their type).
        return this.shapeProvider = new ShapeProvider(this);
    }

    internal AutoShapeGroup ShapeGroup
    {
        get
        {
            return this.shapeProvider.GetShapeGroup();
        }
        set
        {
            this.shapeProvider.SetShapeGroup(value);
            // Redraws so the new group's shapes appear.
            this.Invalidate();
        }
    }

    internal AutoShapeType SelectedShapeType
    {
        get
        {
            AutoShapeItem autoShape = this.SelectedItem;
            return (autoShape != null) ? autoShape.ShapeType : NoShape;
        }
        set
        {
            this.SelectItem(delegate (AutoShapeItem item) { return item.ShapeType == value; });
        }
    }

    #endregion

    #region Private Methods

    private AutoShapeItem SelectedItem
    {
        get { return this.GetSelectedItem(); }
    }

    #endregion
}
