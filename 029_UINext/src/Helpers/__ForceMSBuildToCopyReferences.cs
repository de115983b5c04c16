using GongSolutions.Wpf.DragDrop;
using ICSharpCode.AvalonEdit;
using SpreadsheetGear.Windows.Controls;



namespace UINext.Helpers
{
    /// <summary>
    /// This class references other libraries to force a build of them
    /// </summary>
    static class __ForceMSBuildToCopyReferences
    {
        static void EnsureGongSolutionsWPFDragDrop()
        {
			// Reading a static member makes this assembly reference the drag-drop library, so the
			// build copies it alongside.
			_ = DragDrop.DragDropContextProperty;
        }
        static void EnsureICSharpCodeAvalonEdit()
        {
            // Not used explicitly
        }

        static void EnsureSpreadsheetGearWorkbookView()
		{
        }
    }
}
