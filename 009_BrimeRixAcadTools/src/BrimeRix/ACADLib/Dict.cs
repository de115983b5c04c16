/*
 * Stores and reads one double per name in the drawing. DctSet writes it as the only Real entry of
 * an Xrecord inside a named dictionary of the named-object dictionary, and creates that dictionary
 * on first use. DctGet walks the same two levels back and returns the first Real it finds. Each
 * method opens and commits its own transaction, so neither needs one from the caller, and DctSet
 * also locks the document around its write.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace BrimeRix.ACADLib
{
    /// <summary>Values kept in the drawing: a record (Xrecord) of a dictionary in the drawing's named-object dictionary.</summary>
    public static class Dict
    {
        /// <summary>
        /// Returns true and sets value only when the dictionary, the record and a Real entry all
        /// exist; on every false path value keeps what the caller passed in, so the caller can
        /// preload a default.
        /// </summary>
        public static bool DctGet(Document doc, string dictName, string recordName, ref double value)
        {
            var db = doc.Database;
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var nod = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead);
                if (!nod.Contains(dictName)) return false;
                var dict = (DBDictionary)tr.GetObject(nod.GetAt(dictName), OpenMode.ForRead);
                if (!dict.Contains(recordName)) return false;
                var rec = (Xrecord)tr.GetObject(dict.GetAt(recordName), OpenMode.ForRead);
                if (rec.Data == null) return false;
                foreach (TypedValue tv in rec.Data)
                {
                    // Entries of other types are skipped, and when there are two Reals only the
                    // first is read.
                    if (tv.TypeCode == (int)DxfCode.Real)
                    {
                        value = (double)tv.Value;
                        tr.Commit();
                        return true;
                    }
                }
                return false;
            }
        }

        public static void DctSet(Document doc, string dictName, string recordName, double value)
        {
            var db = doc.Database;
            using (doc.LockDocument())
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var nod = (DBDictionary)tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite);
                DBDictionary dict;
                if (nod.Contains(dictName))
                {
                    dict = (DBDictionary)tr.GetObject(nod.GetAt(dictName), OpenMode.ForWrite);
                }
                else
                {
                    dict = new DBDictionary();
                    nod.SetAt(dictName, dict);
                    tr.AddNewlyCreatedDBObject(dict, true);
                }
                // A new Xrecord holding exactly one Real is stored under recordName, so any other
                // entries the earlier record carried are not kept.
                var rec = new Xrecord { Data = new ResultBuffer(new TypedValue((int)DxfCode.Real, value)) };
                dict.SetAt(recordName, rec);
                tr.AddNewlyCreatedDBObject(rec, true);
                tr.Commit();
            }
        }
    }
}
