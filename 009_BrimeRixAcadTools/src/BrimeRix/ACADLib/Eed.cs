/*
 * Writes and reads one XDATA value per application on a database object. EedSet works inside the
 * caller's transaction. It registers the application name in the RegApp table on first use, then
 * sets the object's XDATA to that name followed by one value typed by ToTypedValue. EedGet reads
 * back the entry after the name, either from an object already open or by opening the id in an
 * open-close transaction of its own.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;

namespace BrimeRix.ACADLib
{
    /// <summary>
    /// Extended entity data (XDATA): one value per application name. The application name is
    /// registered in the drawing when it is first used.
    /// </summary>
    public static class Eed
    {
        /// <summary>
        /// Setting XData for this application replaces its earlier data on the object, so a second
        /// call overwrites the value instead of adding one.
        /// </summary>
        public static void EedSet(Transaction tr, ObjectId id, string appName, object value)
        {
            var obj = tr.GetObject(id, OpenMode.ForWrite);
            var regApps = (RegAppTable)tr.GetObject(obj.Database.RegAppTableId, OpenMode.ForRead);
            if (!regApps.Has(appName))
            {
                regApps.UpgradeOpen();
                var app = new RegAppTableRecord { Name = appName };
                regApps.Add(app);
                tr.AddNewlyCreatedDBObject(app, true);
            }
            obj.XData = new ResultBuffer(new TypedValue((int)DxfCode.ExtendedDataRegAppName, appName), ToTypedValue(value));
        }

        /// <summary>
        /// Doubles and floats become a real, int a 32-bit integer and short a 16-bit integer; any
        /// other type is stored as its string form, so EedGet gives it back as a string.
        /// </summary>
        private static TypedValue ToTypedValue(object value)
        {
            switch (value)
            {
                case double d: return new TypedValue((int)DxfCode.ExtendedDataReal, d);
                case float f: return new TypedValue((int)DxfCode.ExtendedDataReal, (double)f);
                case int i: return new TypedValue((int)DxfCode.ExtendedDataInteger32, i);
                case short s: return new TypedValue((int)DxfCode.ExtendedDataInteger16, s);
                default: return new TypedValue((int)DxfCode.ExtendedDataAsciiString, Convert.ToString(value));
            }
        }

        /// <summary>The application's first value, or null when the object has none.</summary>
        public static object EedGet(DBObject obj, string appName)
        {
            var rb = obj.GetXDataForApplication(appName);
            if (rb == null) return null;
            var values = rb.AsArray();
            // Index 0 holds the application name, so the value written by EedSet is at index 1;
            // later entries are ignored.
            return values.Length > 1 ? values[1].Value : null;
        }

        public static object EedGet(ObjectId id, string appName)
        {
            using (var tr = id.Database.TransactionManager.StartOpenCloseTransaction())
            {
                return EedGet(tr.GetObject(id, OpenMode.ForRead), appName);
            }
        }
    }
}
