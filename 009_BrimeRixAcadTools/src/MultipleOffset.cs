using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Mitero.Library.Extensions;
using Mitero.Translations;
using BrimeRix.Acad.Tools.Tools.MultipleOffset;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools
{
    /// <summary>
    /// Offsets the selected curves several times at once. The offsets are typed as a list such as
    /// "2, 5, 3*2, 2.5": each value is the distance from the previous offset curve, and "3*2" stands
    /// for three offsets of 2. The form (MultipleOffsetForm) previews them as transient graphics
    /// while the list is typed, and OK draws them.
    /// </summary>
    public class MultipleOffset
    {
        public MulOffSettings _mySettings = new MulOffSettings("MiteroMultipleOffset");

        /// <summary>The curves picked at the start.</summary>
        public ObjectId[] _selected = new ObjectId[0];

        /// <summary>The saved offset lists the form hands back when it closes.</summary>
        public List<string> settingsToSave;

        /// <summary>1 offsets to the right of each curve's direction (outside for circles), -1 to the other side.</summary>
        public int side = 1;

        /// <summary>Handles of the curves drawn by the last Offset, in the order they were made.</summary>
        public List<Handle> testHandlesList = new List<Handle>();

        private readonly List<Entity> _transients = new List<Entity>();

        public void Start()
        {
            var ed = Application.DocumentManager.MdiActiveDocument.Editor;
            SelectionFilter filter = new SelectionFilter(new TypedValue[]
                {
                    new TypedValue((int)DxfCode.Operator, "<or"),
                    new TypedValue((int)DxfCode.Start, "LWPOLYLINE"),
                    new TypedValue((int)DxfCode.Start, "LINE"),
                    new TypedValue((int)DxfCode.Start, "ARC"),
                    new TypedValue((int)DxfCode.Start, "CIRCLE"),
                    new TypedValue((int)DxfCode.Operator, "or>"),
                });
            PromptSelectionOptions pso = new PromptSelectionOptions();
            pso.MessageForAdding = "\nSelect objects to offset:".Translate() + " ";
            PromptSelectionResult psr = ed.GetSelection(pso, filter);
            if (psr.Status != PromptStatus.OK) return;
            _selected = psr.Value.GetObjectIds();

            MultipleOffsetForm form = new MultipleOffsetForm();
            form.passSettings(this);
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(form);
        }

        /// <summary>
        /// The distances of the offset curves from the source, one for each offset; a text that is
        /// no list of numbers gives an empty list.
        /// </summary>
        public static List<double> ParseOffsets(string offsets)
        {
            var result = new List<double>();
            double total = 0;
            try
            {
                foreach (var part in (offsets ?? string.Empty).Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    if (part.Trim() == string.Empty) continue;
                    var pieces = part.Split('*');
                    int count = pieces.Length == 2 ? int.Parse(pieces[0].Trim()) : 1;
                    double distance = pieces[pieces.Length - 1].ToDouble();
                    for (int i = 0; i < count; i++)
                    {
                        total += distance;
                        result.Add(total);
                    }
                }
            }
            catch (FormatException)
            {
                result.Clear();
            }
            return result;
        }

        /// <summary>
        /// Offsets each of the curves by every distance of the list. With preview the curves are
        /// only shown as transient graphics; otherwise they are added to the current space, beside
        /// their source (layer, colour and linetype), and their handles are kept in testHandlesList.
        /// silent leaves out the message with the number of new curves.
        /// </summary>
        public void Offset(string offsets, ObjectId[] selected, bool preview = false, bool silent = false, bool test = false)
        {
            ClearTransientGraphics();
            var distances = ParseOffsets(offsets);
            if (selected == null || distances.Count == 0) return;

            var doc = Application.DocumentManager.MdiActiveDocument;
            testHandlesList.Clear();
            using (doc.LockDocument())
            using (Transaction tr = doc.Database.TransactionManager.StartTransaction())
            {
                var space = (BlockTableRecord)tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite);
                foreach (var id in selected)
                {
                    var source = tr.GetObject(id, OpenMode.ForRead) as Curve;
                    if (source == null) continue;
                    foreach (var distance in distances)
                    {
                        DBObjectCollection curves;
                        try
                        {
                            curves = source.GetOffsetCurves(distance * side);
                        }
                        catch (Autodesk.AutoCAD.Runtime.Exception)
                        {
                            continue; // e.g. a circle offset inwards past its centre
                        }
                        foreach (Entity ent in curves)
                        {
                            ent.Layer = source.Layer;
                            ent.Color = source.Color;
                            ent.Linetype = source.Linetype;
                            if (preview)
                            {
                                _transients.Add(ent);
                                TransientManager.CurrentTransientManager.AddTransient(ent, TransientDrawingMode.DirectShortTerm, 128, new IntegerCollection());
                            }
                            else
                            {
                                space.AppendEntity(ent);
                                tr.AddNewlyCreatedDBObject(ent, true);
                                testHandlesList.Add(ent.Handle);
                            }
                        }
                    }
                }
                tr.Commit();
            }
            if (!preview && !silent)
                doc.Editor.WriteMessage("\n" + "Offset curves created:".Translate() + " " + testHandlesList.Count);
        }

        /// <summary>Switches the side and shows the preview on the other side.</summary>
        public void ChangeSide(string offsets)
        {
            side = -side;
            Offset(offsets, _selected, true);
        }

        public void ClearTransientGraphics()
        {
            foreach (var ent in _transients)
            {
                TransientManager.CurrentTransientManager.EraseTransient(ent, new IntegerCollection());
                ent.Dispose();
            }
            _transients.Clear();
        }

        /// <summary>Saves the offset lists the form kept (added or removed ones).</summary>
        public void SaveNewSettings()
        {
            if (settingsToSave != null)
                _mySettings.Settings.offsets = settingsToSave;
            _mySettings.SaveSettings();
        }
    }
}
