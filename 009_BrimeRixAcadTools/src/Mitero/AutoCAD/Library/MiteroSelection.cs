/*
 * Gets selections in the active drawing: by prompt, from the pickfirst set, or as every entity of
 * a named layout, either all of them or only those not on off or frozen layers. Each method
 * returns the editor's PromptSelectionResult unchanged, so callers must check its Status. The
 * layout methods share one filter builder, which either matches the layout alone or also excludes
 * a list of layer names.
 */
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Mitero.AutoCAD.Library
{
    /// <summary>Selections in the active drawing.</summary>
    public static class MiteroSelection
    {
        /// <summary>
        /// Read again on every use, so it always refers to the drawing that is active at that
        /// moment.
        /// </summary>
        private static Editor Ed => Application.DocumentManager.MdiActiveDocument.Editor;

        /// <summary>Asks the user to select objects with the given message.</summary>
        public static PromptSelectionResult SelectEntities(string message)
        {
            var options = new PromptSelectionOptions { MessageForAdding = message };
            return Ed.GetSelection(options);
        }

        /// <summary>The objects selected before the command started; Error when there are none.</summary>
        public static PromptSelectionResult GetPickfirstEntities()
        {
            return Ed.SelectImplied();
        }

        /// <summary>All entities of the layout.</summary>
        public static PromptSelectionResult GetAllEntities(string layoutName)
        {
            return Ed.SelectAll(LayoutFilter(layoutName, null));
        }

        /// <summary>The entities of the layout that are on layers neither off nor frozen.</summary>
        public static PromptSelectionResult GetVisibleEntities(string layoutName)
        {
            var db = Application.DocumentManager.MdiActiveDocument.Database;
            string hidden;
            using (var tr = db.TransactionManager.StartOpenCloseTransaction())
            {
                var layers = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
                // Joins the names into one comma-separated pattern, which the filter treats as
                // "any of these". For example, A off and B frozen give "A,B".
                hidden = string.Join(",", layers.Cast<ObjectId>()
                    .Select(id => (LayerTableRecord)tr.GetObject(id, OpenMode.ForRead))
                    .Where(l => l.IsOff || l.IsFrozen).Select(l => l.Name));
            }
            // With no hidden layers, the NOT group is left out and every entity of the layout is
            // selected.
            return Ed.SelectAll(LayoutFilter(layoutName, hidden.Length > 0 ? hidden : null));
        }

        private static SelectionFilter LayoutFilter(string layoutName, string hiddenLayers)
        {
            if (hiddenLayers == null)
            {
                return new SelectionFilter(new[] { new TypedValue((int)DxfCode.LayoutName, layoutName) });
            }
            // The NOT operators wrap the layer test, so an entity on any listed layer is excluded
            // while the layout test still applies.
            return new SelectionFilter(new[]
            {
                new TypedValue((int)DxfCode.LayoutName, layoutName),
                new TypedValue((int)DxfCode.Operator, "<NOT"),
                new TypedValue((int)DxfCode.LayerName, hiddenLayers),
                new TypedValue((int)DxfCode.Operator, "NOT>")
            });
        }
    }
}
