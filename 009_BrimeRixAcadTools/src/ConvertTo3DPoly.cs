/*
 * Runs a command that passes selected lines, arcs, circles and polylines through
 * MyCommands.mitero_autocadgrading, using a mid-ordinate distance and an erase-source choice kept
 * in a settings object. ConvertTo3DPline selects the objects and lets the user change both options
 * in a loop. It then calls the grading routine once per object and keeps the largest returned
 * OldIdPtr. If that value reaches 10000, it warns and offers a new distance, proceeding anyway, or
 * stopping. Draw3DPolyline makes the final call per object, erases sources when asked, and saves
 * the settings.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Mitero.Translations;
using BrimeRix.ACADLib;
using System.Windows;
using Application = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace BrimeRix.Acad.Tools
{
    public class ConvertTo3DPoly
    {
        /// <summary>
        /// Returns false, after showing a translated message, when MiteroNetUtils reports another
        /// matching AutoCAD instance, and true otherwise, so callers should continue only on true.
        /// </summary>
        public bool SameAutoCADRunning()
        {
            if (MiteroNetUtils.IsSameAutoCADRunning() ==true)
            {
                MessageBox.Show("Only single instance of AutoCAD can be running for this command. Please close all other instances of AutoCAD and run the command again.".Translate());
                return false;
            }
            return true;
            }

        public bool CheckLicense()
        {
            
            return true;
        }

        /// <summary>
        /// The database, document and editor are read from the active document when the object is
        /// constructed, so an instance stays tied to the drawing that was active at that moment.
        /// </summary>
        private Database db = Application.DocumentManager.MdiActiveDocument.Database;

        private Document doc = Application.DocumentManager.MdiActiveDocument;

        private Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;

        public void ConvertTo3DPline()
        {
            // The <or and or> operators wrap the five type names, so an object matching any one of
            // them passes the selection filter.
            TypedValue[] filList = new TypedValue[]
                {
                    new TypedValue((int)DxfCode.Operator, "<or"),
                    new TypedValue((int)DxfCode.Start, "LWPOLYLINE"),
                    new TypedValue((int)DxfCode.Start, "POLYLINE"),
                    new TypedValue((int)DxfCode.Start, "LINE"),
                    new TypedValue((int)DxfCode.Start, "ARC"),
                    new TypedValue((int)DxfCode.Start, "CIRCLE"),
                    new TypedValue((int)DxfCode.Operator, "or>"),
                };
            SelectionFilter selFilter = new SelectionFilter(filList);

            PromptSelectionOptions pso = new PromptSelectionOptions();
            pso.MessageForAdding = "\nSelect objects:".Translate() + " ";
            pso.Keywords.Add("Mid-ordinate", "Mid-ordinate".Translate());
            pso.Keywords.Add("Erase", "Erase".Translate());
            pso.Keywords.Add("Exit", "Exit".Translate());
            pso.Keywords.Default = "Exit";

            PromptSelectionResult psr = ed.GetSelection(pso, selFilter);
            // Any status other than OK, including a keyword typed at the selection prompt, ends
            // the command.
            if (psr.Status != PromptStatus.OK) return;

            // The option prompt repeats until Enter, which gives status None because AllowNone is
            // set, or until Cancel. Each keyword edits one setting and then the prompt is shown
            // again. These edits are held in _settings and saved only later, by Draw3DPolyline or
            // after a new distance is entered in the warning loop.
            PromptKeywordOptions pko = new PromptKeywordOptions("\nEnter an option ");
            pko.Keywords.Add("Mid-ordinate", "Mid-ordinate".Translate());
            pko.Keywords.Add("Erase", "Erase".Translate());
            pko.AllowNone = true;

            PromptResult pr = ed.GetKeywords(pko);
            while (pr.Status == PromptStatus.OK || pr.Status == PromptStatus.Keyword)
            {
                if (pr.StringResult == "Mid-ordinate")
                {
                    PromptDistanceOptions pCount0 = new PromptDistanceOptions("\nMid-ordinate distance:".Translate() + " ");

                    pCount0.DefaultValue = _settings.Settings.MidOrdinateDist;

                    // Only Cancel stops the command here; any other status still stores
                    // pDouble.Value as the new distance.
                    PromptDoubleResult pDouble = ed.GetDistance(pCount0);
                    if (pDouble.Status == PromptStatus.Cancel)
                        return;
                    _settings.Settings.MidOrdinateDist = pDouble.Value;
                }

                else if (pr.StringResult == "Erase")
                {

                    PromptKeywordOptions eo = new PromptKeywordOptions("\nErase source object after offsetting?".Translate() + " ");
                    eo.Keywords.Add("Yes", "Yes".Translate());
                    eo.Keywords.Add("No", "No".Translate());
                    // The stored answer, "Yes" or "No", becomes the default, so Enter keeps the
                    // current choice; Draw3DPolyline erases only when it equals "Yes".
                    eo.Keywords.Default = _settings.Settings.EraseObject;
                    var eopr = ed.GetKeywords(eo);
                    if (eopr.Status == PromptStatus.Cancel)
                        return;
                    _settings.Settings.EraseObject = eopr.StringResult;
                }
                pr = ed.GetKeywords(pko);


            }
            // Enter ends the loop with status None and continues to the conversion; Cancel ends
            // the command.
            if (pr.Status == PromptStatus.Cancel)
                return;

            // First pass: each object is run with -1 as the second argument, and only the returned
            // OldIdPtr, read as a number, is used, keeping the largest. For example, values 120,
            // 9800 and 15000 leave 15000, which triggers the warning.
            long highestOldIdValue = 0;
            foreach (SelectedObject so in psr.Value)
            {
                var newObjectId = MyCommands.mitero_autocadgrading(so.ObjectId, -1, 0, 0, 0, -1.0, _settings.Settings.MidOrdinateDist);
                if ((long)newObjectId.OldIdPtr > highestOldIdValue)
                {
                    highestOldIdValue = (long)newObjectId.OldIdPtr;
                }
            }
            if (highestOldIdValue >= 10000)
            {
                // Each round prompts again. Mid-ordinate takes a new distance, saves it and
                // recomputes the largest value; Yes converts at the current distance; No ends the
                // command. The loop ends by itself only when a recomputed value falls below 10000.
                while (highestOldIdValue >= 10000)
                {
                     pko = new PromptKeywordOptions("\nMid-ordinate distance is very small, operation might be very slow. Would you like to proceed or".Translate() + " ");
                     pko.Keywords.Clear();
                    pko.Keywords.Add("Mid-ordinate", "Mid-ordinate".Translate());
                    pko.Keywords.Add("Yes", "Yes".Translate());
                    pko.Keywords.Add("No", "No".Translate());
                    pko.Keywords.Default = "No";

                     // Any result other than OK ends the command.
                     pr = ed.GetKeywords(pko);
                    if (pr.Status != PromptStatus.OK)
                        return;
                    if (pr.StringResult == "Mid-ordinate")
                    {

                        PromptDistanceOptions pCount0 = new PromptDistanceOptions("\nMid-ordinate distance:".Translate() + " ");

                        pCount0.DefaultValue = _settings.Settings.MidOrdinateDist;
                        PromptDoubleResult pDouble = ed.GetDistance(pCount0);
                        if (pDouble.Status != PromptStatus.OK)
                            return;
                        _settings.Settings.MidOrdinateDist = pDouble.Value;

                        // Saving here keeps the new distance even if a later prompt is cancelled.
                        _settings.SaveSettings();
                        highestOldIdValue = 0;


                        foreach (SelectedObject so in psr.Value)
                        {
                            var newObjectId = MyCommands.mitero_autocadgrading(so.ObjectId, -1, 0, 0, 0, -1.0, _settings.Settings.MidOrdinateDist);
                            if ((long)newObjectId.OldIdPtr > highestOldIdValue)
                            {
                                highestOldIdValue = (long)newObjectId.OldIdPtr;
                            }
                        }
                    }

                    else if (pr.StringResult == "Yes")
                    {
                        Draw3DPolyline(psr.Value.GetObjectIds());
                        return;
                    }
                    else if (pr.StringResult == "No")
                    {
                        return;
                    }
                }
                // Reached after a new distance brought the value under 10000; the last keyword is
                // then Mid-ordinate, so the conversion proceeds with that distance.
                if (pr.StringResult == "Mid-ordinate")
                {
                    Draw3DPolyline(psr.Value.GetObjectIds());
                }
            }
            else
            {
                // Below the threshold on the first pass, the conversion runs without any warning.
                Draw3DPolyline(psr.Value.GetObjectIds());
            }

        }



        /// <summary>
        /// Calls the grading routine with 0 as the second argument for each object. When
        /// EraseObject is "Yes", it then erases that source object in its own transaction after the
        /// call. Settings are saved once, after all objects are done.
        /// </summary>
        public void Draw3DPolyline(ObjectId[] objectIDs)
        {
            foreach (var objectId in objectIDs)
            {
                var ent = MyCommands.mitero_autocadgrading(objectId, 0, 0, 0, 0, -1.0, _settings.Settings.MidOrdinateDist);
                if (_settings.Settings.EraseObject == "Yes")
                {
                    using (Transaction tr = db.TransactionManager.StartTransaction())
                    {
                        var ent0 = tr.GetObject(objectId, OpenMode.ForWrite);
                        ent0.Erase();
                        tr.Commit();
                    }
                }
            }

            _settings.SaveSettings();
        }

        /// <summary>
        /// Loaded under the name MiteroConvertTo3DPoly and shared by both methods; MidOrdinateDist
        /// and EraseObject on its Settings object are the only values read and written.
        /// </summary>
        public ConvertTo3DPolySettings _settings = new ConvertTo3DPolySettings("MiteroConvertTo3DPoly");
    
    }
}
