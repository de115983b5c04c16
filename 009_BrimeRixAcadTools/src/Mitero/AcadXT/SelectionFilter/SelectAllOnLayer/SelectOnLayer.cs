/*
 * Lets the user pick one object, then reads the object's layer and the layout name of the current
 * space in one transaction. It then selects every object that matches both. The matches become the
 * implied selection, their count is written to the command line and their ids are returned. A
 * cancelled pick or an empty result returns an empty array.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Mitero.Translations;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace Mitero.AcadXT.SelectionFilter.SelectAllOnLayer
{
    /// <summary>
    /// Selects every object in the current space that lies on the layer of a picked object; the
    /// result is left as the drawing's selection (pickfirst) for the next command.
    /// </summary>
    public class SelectOnLayer
    {
        public ObjectId[] Select()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var ed = doc.Editor;
            PromptEntityResult per = ed.GetEntity("\nSelect an object on the layer:".Translate() + " ");
            if (per.Status != PromptStatus.OK) return new ObjectId[0];

            string layer;
            string layout;
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                layer = ((Entity)tr.GetObject(per.ObjectId, OpenMode.ForRead)).Layer;
                var space = (BlockTableRecord)tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForRead);
                // In model space this is the Model layout. Filtering on it keeps SelectAll to the
                // current space instead of every layout.
                layout = ((Layout)tr.GetObject(space.LayoutId, OpenMode.ForRead)).LayoutName;
                tr.Commit();
            }
            var filter = new Autodesk.AutoCAD.EditorInput.SelectionFilter(new[]
                {
                    new TypedValue((int)DxfCode.LayerName, layer),
                    new TypedValue((int)DxfCode.LayoutName, layout)
                });
            // When nothing matches, the status is not OK and no selection is set.
            PromptSelectionResult psr = ed.SelectAll(filter);
            if (psr.Status != PromptStatus.OK) return new ObjectId[0];
            var ids = psr.Value.GetObjectIds();
            ed.SetImpliedSelection(ids);
            ed.WriteMessage("\n" + string.Format("{0} objects selected on layer {1}.".Translate(), ids.Length, layer));
            return ids;
        }
    }
}
