/*
 * Helpers for summing numbers written in drawing text. SelectAndFilter prompts for single-line
 * text, multiline text and block references in model space. SumOfText takes the first numeric run
 * from a string and parses it; a failure is reported on the command line and counts as 0.
 * ParseMText splits multiline contents into paragraphs. The print methods place the result as new
 * single-line text in model space, and PrintSumToPointInternal commits the transaction it is
 * given.
 */
using System;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using System.Text.RegularExpressions;

namespace BrimeRix.Acad.Tools
{
    public class PropCopy
    {
        /// <summary>
        /// Holds the editor of the document that is active when this object is constructed, and
        /// messages keep going to that editor.
        /// </summary>
        private readonly Editor acDocEd = Application.DocumentManager.MdiActiveDocument.Editor;

        internal PromptSelectionResult SelectAndFilter()
        {
            // DXF group 0 limits the entity types and group 410 limits the layout name, so only
            // model-space items pass the filter.
            var opfSel = new SelectionFilter(new[] {
                    new TypedValue(0, "TEXT,MTEXT,INSERT"),
                    new TypedValue(410, "Model")  //current space Model only
                });

            var opSel = new PromptSelectionOptions
            {
                RejectObjectsFromNonCurrentSpace = true,
                SelectEverythingInAperture = true,
                MessageForAdding = ("\nSelect texts to sum:".Translate() + " ")
            };
            return acDocEd.GetSelection(opSel, opfSel);
        }

        internal DBText CastToText(ObjectId id, Transaction tr)
        {
            // Returns null when the id is not single-line text.
            return tr.GetObject(id, OpenMode.ForRead) as DBText;     //cast objectid to dbtext

        }

        internal double SumOfText(DBText text)
        {
            var ed = Application.DocumentManager.MdiActiveDocument.Editor;
            return SumOfText(text.TextString);
        }

        internal double SumOfText(string text)
        {
            double sum = 0;
            try
            {
                // Captures the first run of digits, dots, commas or pipes. For example, "L=12.5m"
                // yields "12.5", and a minus sign is never part of the match.
                var sys = @"[0-9\.|,]+";
                // Parses with the current culture and allows only a decimal point. So "12.5" gives
                // 12.5 where the separator is '.', while a run with no digits, or with a separator
                // the culture does not accept, throws FormatException and leaves the sum at 0.
                sum = double.Parse(Regex.Match(text, sys).Value, System.Globalization.NumberStyles.AllowDecimalPoint);
            }
            catch (Exception e)
            {
                if (e is FormatException)
                {
                    acDocEd.WriteMessage("\n{0} - not a number or unknown format!".Translate(), [text]);
                }
                else if (e is OverflowException)
                {
                    acDocEd.WriteMessage("\n'{0}' is outside the range of a Double.".Translate(), [text]);
                }
                else
                {
                    acDocEd.WriteMessage("\nUnknown Error.".Translate());
                }
            }
            return sum;
        }

        internal string[] ParseMText(string original)
        {
            // Splits on the literal \P paragraph code, so "10\P20" yields "10" and "20", and the
            // caller sums each one separately.
            string[] delim = { "\\P" };
            return original.Split(delim, StringSplitOptions.None);
        }

        public void PrintSum(Database CurDb, double Sum)
        {

            var _ed = Application.DocumentManager.MdiActiveDocument.Editor;
            PromptPointOptions prPtOpts = new("") { Message = ("\nEnter the point to print sum of selected values:".Translate() + " ") };
            PromptPointResult prPtRes = _ed.GetPoint(prPtOpts);
            // Cancelling the point prompt leaves the drawing unchanged.
            if (prPtRes.Status != PromptStatus.OK) return;
            Point3d ptSum = prPtRes.Value;

            using (Transaction tr = CurDb.TransactionManager.StartTransaction())
            {
                PrintSumToPointInternal(CurDb, Sum, ptSum, tr);
            }
        }

        public void PrintSumToPoint(Database CurDb, double Sum, Point3d ptSum, Transaction tr)
        {
            PrintSumToPointInternal(CurDb, Sum, ptSum, tr);
        }

        internal void PrintSumToPointInternal(Database CurDb, double Sum, Point3d ptSum, Transaction tr)
        {
            TextStyleTable txTable = tr.GetObject(CurDb.TextStyleTableId, OpenMode.ForRead, false) as TextStyleTable;
            BlockTable acBlkTbl = tr.GetObject(CurDb.BlockTableId, OpenMode.ForRead) as BlockTable;
            BlockTableRecord acBlkTblRec = tr.GetObject(acBlkTbl[BlockTableRecord.ModelSpace], OpenMode.ForWrite) as BlockTableRecord;

            using (var acDBText = new DBText())
            {
                acDBText.SetDatabaseDefaults();
                acDBText.LayerId = CurDb.Clayer;
                // 256 is ByLayer, so the text takes the colour of the current layer.
                acDBText.ColorIndex = 256;
                acDBText.Position = ptSum;
                acDBText.TextString = Sum.ToString();
                acBlkTblRec.AppendEntity(acDBText);
                tr.AddNewlyCreatedDBObject(acDBText, true);
            }
            // Commits here, which ends the transaction for PrintSum and for callers of
            // PrintSumToPoint.
            tr.Commit();
        }
    }
}
