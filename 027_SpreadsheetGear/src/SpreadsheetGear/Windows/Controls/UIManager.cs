namespace SpreadsheetGear.Windows.Controls;

using System.Windows;
using System.Windows.Controls;
using SpreadsheetGear.Shapes;

#region UIManager
/// <summary>
/// The UIManager class can be used to create a custom WPF controls that can be added to the Shapes collection of an <see cref="IDrawing"/> to create WPF based custom controls in a <see cref="WorkbookView"/> or <see cref="WorksheetControl"/>.
/// </summary>
public partial class UIManager : ICustomControlFactory
{
    /// <summary>
    /// This method is called from the GUI thread to create a custom <see cref="FrameworkElement"/> for the specified <paramref name="shape"/>.
    /// </summary>
    /// <remarks>
    /// Create a new <see cref="FrameworkElement"/> from this method and return it.  Use properties of the specified
    /// <paramref name="shape"/> where necessary to set your control's <i>Content</i>, <i>DataContext</i>, <i>Tag</i>, etc.
    /// </remarks>
    /// <param name="shape">
    /// The <see cref="IShape"/> on the drawing canvas that we are creating a <see cref="FrameworkElement"/> for.
    /// </param>
    public virtual FrameworkElement CreateCustomControl(IShape shape) => null;

    /// <summary>
    /// Marked protected so that only a derived class can create an instance.
    /// </summary>
    protected UIManager(IWorkbookSet workbookSet)
    {
        // The manager for this workbook set is looked up first, because the next line calls it.
        _uiManager = WorkbookSetUIManager.FromWorkbookSet(workbookSet);
        // This registers the instance while the derived constructor body has not yet run, so
        // derived fields may still be unset.
        _uiManager.SetCustomControlFactory(this);
    }

    /// <summary>
    /// The factory interface is implemented explicitly so it stays hidden from users of this class,
    /// and each call is forwarded to the virtual CreateCustomControl. The base version returns
    /// null.
    /// </summary>
    object ICustomControlFactory.CreateControl(SpreadsheetGear.Shapes.IShape shape) => CreateCustomControl(shape);
}
#endregion
