/*
 * Runs the text-summing command. It reports the decimal separator in use, gets a selection through
 * the shared PropCopy helper and adds up the numbers in each item inside a read transaction. It
 * then prints the total and lets the user place it as text. Single-line text counts once,
 * multiline text once per paragraph, and block references once per visible attribute. Any
 * exception on the way is caught, and only its message is shown.
 */
using System;
using System.Globalization;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Mitero.Translations;


namespace BrimeRix.Acad.Tools
{
    public class SumTool
    {
        /// <summary>
        /// All three fields come from the document that is active at construction time.
        /// </summary>
        private readonly Document acDoc = Application.DocumentManager.MdiActiveDocument;
        private readonly Database acCurDB = Application.DocumentManager.MdiActiveDocument.Database;
        private readonly Editor acDocEd = Application.DocumentManager.MdiActiveDocument.Editor;

        public PropCopy toolset = new();

        public void SumFromSelText()
        {
            // Parsing uses this separator, so values written with the other one fail to parse and
            // count as 0.
            acDocEd.WriteMessage("\nUsing current system decimal separator:".Translate() + " " + NumberFormatInfo.CurrentInfo.NumberDecimalSeparator.ToString());
            var Sum = 0.0;
            try
            {
                PromptSelectionResult promptSelectionResult = toolset.SelectAndFilter();
                if (promptSelectionResult.Status == PromptStatus.OK)
                {
                    // The transaction only reads and is disposed without a commit. PrintSum opens
                    // its own transaction for writing.
                    using (Transaction tr = acCurDB.TransactionManager.StartTransaction())
                    {
                        Sum = ProcesSelectionInternal(promptSelectionResult, tr);
                    }
                    acDocEd.WriteMessage("\nSelect values sum equals: {0}".Translate(), Sum);
                    toolset.PrintSum(acCurDB, Sum);

                }
                else
                {
                    Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("\nNo text objects selected!".Translate());
                }
            }
            catch (System.Exception e)
            {
                acDocEd.WriteMessage(e.Message);
            }
        }

        public double ProcesSelection(PromptSelectionResult result, Transaction tr)
        {
            return ProcesSelectionInternal(result, tr);
        }

        internal double ProcesSelectionInternal(PromptSelectionResult result, Transaction tr)
        {
            var totalsum = 0.0;
            foreach (SelectedObject selObj in result.Value)
            {
                var id = selObj.ObjectId;
                
                // Entities are matched by DXF class name, so at most one branch runs per entity,
                // and other classes add nothing.
                if (id.ObjectClass.Name == "AcDbText")
                {
                    DBText mytxt = toolset.CastToText(id, tr);
                    double sum = toolset.SumOfText(mytxt);
                    totalsum += sum;
                }

                if (id.ObjectClass.Name == "AcDbMText")
                {
                    var mtxt = tr.GetObject(id, OpenMode.ForRead) as MText;
                    var lines = toolset.ParseMText(mtxt.Contents);
                    foreach (var item in lines)
                    {
                        var lsum = toolset.SumOfText(item);
                        totalsum += lsum;
                    }
                }

                if (id.ObjectClass.Name == "AcDbBlockReference")
                {
                    var blk = tr.GetObject(id, OpenMode.ForRead) as BlockReference;
                    foreach (ObjectId attId in blk.AttributeCollection)
                    {
                        var att = tr.GetObject(attId, OpenMode.ForRead) as AttributeReference;
                        // Invisible attributes are skipped; the attributes after them are still
                        // summed.
                        if (att.Invisible) continue;
                        // The tag and value of each visible attribute are echoed to the command
                        // line before they are summed.
                        acDocEd.WriteMessage("\n" + att.Tag.ToString());
                        acDocEd.WriteMessage("\n" + att.TextString.ToString());
                        totalsum += toolset.SumOfText(att.TextString);
                    }
                }
            }
            // Rounding to 13 places removes floating-point residue. For example, 0.1 + 0.2 =
            // 0.30000000000000004 becomes 0.3.
            return Math.Round(totalsum,13);
        }
    }
}
