using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Mitero.Translations;
using BrimeRix.Acad.Tools.Tools;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// Draw order by layer: the objects of the layers chosen to go above are brought to the front,
    /// and those of the layers chosen to go below are sent to the back. Each list runs from top to
    /// bottom, and the objects of one layer keep their order among themselves.
    /// </summary>
    public class DrawOrder
    {
        public void Start()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            var layers = new List<DrawOrderByLayer.LayerModel>();
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                var lt = (LayerTable)tr.GetObject(doc.Database.LayerTableId, OpenMode.ForRead);
                foreach (ObjectId id in lt)
                    layers.Add(new DrawOrderByLayer.LayerModel(id, ((LayerTableRecord)tr.GetObject(id, OpenMode.ForRead)).Name));
                tr.Commit();
            }
            var form = new DrawOrderByLayer(layers);
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(form);
            if (form.DialogResult == System.Windows.Forms.DialogResult.OK)
                reorder(form.Above, form.Below);
        }

        /// <summary>Reorders the current space; layers are found by name.</summary>
        public void reorder(List<DrawOrderByLayer.LayerModel> above, List<DrawOrderByLayer.LayerModel> below)
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            using (doc.LockDocument())
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForRead);
                var dot = (DrawOrderTable)tr.GetObject(space.DrawOrderTableId, OpenMode.ForWrite);
                var order = dot.GetFullDrawOrder(0).Cast<ObjectId>().ToList();
                var layerOf = order.ToDictionary(id => id, id => ((Entity)tr.GetObject(id, OpenMode.ForRead)).Layer);

                ObjectIdCollection OnLayer(string name) =>
                    new ObjectIdCollection(order.Where(id => string.Equals(layerOf[id], name, System.StringComparison.OrdinalIgnoreCase)).ToArray());

                // The last layer of the list is brought to the front first, so the first one ends on top.
                for (int i = above.Count - 1; i >= 0; i--)
                {
                    var ids = OnLayer(above[i].Name);
                    if (ids.Count > 0) dot.MoveToTop(ids);
                }
                // The first layer of the list is sent to the back first, so the last one ends at the bottom.
                foreach (var layer in below)
                {
                    var ids = OnLayer(layer.Name);
                    if (ids.Count > 0) dot.MoveToBottom(ids);
                }
                tr.Commit();
            }
            doc.Editor.Regen();
            doc.Editor.WriteMessage("\nDraw order changed.".Translate());
        }
    }
}
