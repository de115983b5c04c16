/*
 * Totals curve lengths per entity type. The constructor prompts for a selection and wraps each
 * selected curve in a LengthModel. Inside the same transaction, Start groups the curves by runtime
 * type name, rounds each group to the drawing's linear precision and shows the totals dialog
 * modally. Start must run while the transaction is open, because each Length reads the database
 * entity on access. The dialog reads totalLengthList, GetPrecision and Rounding back from this
 * object.
 */
using System;
using System.Collections.Generic;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using BrimeRix.ACADLib;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools
{
    internal class LengthModel
    {
        private readonly Entity _entity;

        internal LengthModel(Entity entity)
        {
            _entity = entity;
        }

        /// <summary>
        /// Recomputed from the wrapped entity on every read, so the entity's transaction has to be
        /// open. Entities that are not curves give 0.
        /// </summary>
        public double Length => GetCurveLength();
        public string Name => _entity.GetType().Name;

        private double GetCurveLength()
        {
            if (_entity == null) return 0;

            var curve = _entity as Curve;

            if (curve == null) return 0;

            var entType = _entity.GetType();

            // Rays and construction lines have no end, so they report positive infinity, which
            // makes their group total infinite as well.
            if (entType == typeof(Ray) || entType == typeof(Xline))
                return double.PositiveInfinity;

            return Math.Abs(curve.GetDistanceAtParameter(curve.EndParam) - curve.GetDistanceAtParameter(curve.StartParam));
        }
    }

    public class TotalLength
    {
        private readonly Database _database = Application.DocumentManager.MdiActiveDocument.Database;
        private readonly Editor _editor = Application.DocumentManager.MdiActiveDocument.Editor;
        private readonly List<LengthModel> SelectedEntities;
        private int _precision = 10;
        internal readonly List<TotalLengthModel> totalLengthList;

        internal TotalLength()
        {

            var tm = _database.TransactionManager;
            var selection = _editor.GetSelection();
            SelectedEntities = new List<LengthModel>();
            totalLengthList = new List<TotalLengthModel>();
            // Replaces the initial 10 with the working database's linear unit precision before any
            // rounding happens.
            _precision = HostApplicationServices.WorkingDatabase.Luprec;
            if (selection.Status == PromptStatus.OK)
            {
                using (Transaction tr = tm.StartTransaction())
                {
                    foreach (var o in selection.Value.GetObjectIds())
                    {
                        var entity = tr.GetObject(o, OpenMode.ForRead) as Entity;
                        if (entity as Curve != null)
                        {
                            SelectedEntities.Add(new LengthModel(entity));
                        }
                    }

                    Start();
                    tr.Commit();
                }
            }
        }

        public void Start()
        {
            if (SelectedEntities.Count == 0)
            {
                _editor.WriteMessage("\nPlease select something before starting this command.".Translate());
                return;
            }

            foreach (var selectedEntity in SelectedEntities)
            {
                // Groups by type name, such as Line or Arc. The first entity of a type creates a
                // row with count 1 and its own length; later ones add to that row.
                var tl = totalLengthList.Find(x => x.Entity == selectedEntity.Name);
                if (tl != null)
                {
                    tl.TotalLength += selectedEntity.Length;
                    tl.TotalCount += 1;
                }
                else
                {
                    totalLengthList.Add(new TotalLengthModel(selectedEntity));
                }
            }

            totalLengthList.Sort((x, y) => x.Entity.CompareTo(y.Entity));

            foreach (var item in totalLengthList)
            {
                item.TotalLength = Rounding(item.TotalLength);
            }

            var t = new TotalLengthForm(this);
            t.ShowDialog();
        }

        internal int GetPrecision()
        {
            return _precision;
        }

        internal void Spit(string msg)
        {
            _editor.WriteMessage("\n" + msg);
        }

        internal double Rounding(double number)
        {
            // With precision 2, 3.14159 becomes round(314.159) / 100 = 3.14. Math.Round rounds
            // halves to even, so 0.125 becomes 0.12.
            var power = Math.Pow(10, _precision);
            return Math.Round(power * number) / power;
        }
    }
}
