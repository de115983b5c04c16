/*
 * Reads the public properties of selected AutoCAD entities through reflection into a list for the
 * spreadsheet form, and writes edited values back. A selection from Start, Select, SelectAll or
 * Test fills _objectIDs. MyEntities then reads every object in one transaction and keeps only the
 * property names common to all of them, plus block attribute values stored under the ATT: prefix.
 * PushProperties finds each AcEntity again by its handle and sets its values. The highlight
 * methods record the highlighted IDs in HighlightedObjects so that UnHighLightAll can clear them.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Internal;
using Autodesk.AutoCAD.Publishing;
using Autodesk.AutoCAD.Runtime;
using BrimeRix.Acad.Tools.Tools.SpreadsheetProperties;
using BrimeRix.Acad.Tools.Tools.Utils;
using Mitero.Translations;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;

namespace BrimeRix.Acad.Tools.Tools.SpreadsheetProperties
{
    public class PropertySpreadsheetController
    {
        /// <summary>
        /// Key prefix that marks block attribute entries in AcEntity.Properties; the rest of the
        /// key is the attribute tag, so tag TITLE is stored as "ATT:TITLE".
        /// </summary>
        const string _attPref = "ATT:";
        const string _bricsBIMPref = "BP_";


        Document _doc;
        Editor _ed;
        Database _db;
        /// <summary>
        /// Object IDs of the current selection; null when Start's prompt was not accepted, in which
        /// case MyEntities returns an empty list.
        /// </summary>
        ObjectId[] _objectIDs;

        /// <summary>
        /// Form shown to the user; RefreshDisplay gives focus back to it when set, and Test links
        /// it to this controller.
        /// </summary>
        public SpreadsheetPropertiesForm _csF;

        public static bool _isDialogueOpened;

        /// <summary>
        /// IDs that UnHighLightAll will unhighlight; HighLightEntity adds to it, and reading
        /// MyEntities replaces it with the whole selection.
        /// </summary>
        private ObjectIdCollection HighlightedObjects;

        /// <summary>
        /// Returns every public property of the entity's runtime type, so a Circle yields its own
        /// properties together with those inherited from Entity.
        /// </summary>
        PropertyInfo[] GetEntityProperties(Entity ent)
        {
            return ent.GetType().GetProperties();
        }

        /// <summary>
        /// Property names skipped for every entity type when MyEntities reads values;
        /// PushProperties does not consult this list.
        /// </summary>
        List<string> blackListGeneral;

        /// <summary>
        /// Property names skipped per entity type, keyed by runtime type name such as "Polyline";
        /// both reading and writing check it.
        /// </summary>
        Dictionary<string, List<string>> blackListEntity;
        /// <summary>
        /// Looks up the type's list and checks for the property; a type with no entry throws
        /// KeyNotFoundException, which the catch turns into false, so unlisted types allow every
        /// property.
        /// </summary>
        bool isOnBlackLEntityList(string entity, string property)
        {
            try
            {
                {
                    return blackListEntity[entity].Contains(property);
                }
            }
            catch
            {
                return false;
            }

        }
        /// <summary>
        /// Builds a new list on each access by reading every selected object in one transaction, so
        /// repeated reads reflect the drawing as it is now. All returned entities hold the same
        /// property keys: a property is kept only if every object read so far exposes it with a
        /// non-null value and no entity blacklist excludes it.
        /// </summary>
        public List<AcEntity> MyEntities
        {
            get
            {
                var entities = new List<AcEntity>();

                if (_objectIDs == null)
                    return entities;

                // The whole selection is recorded here so that a later UnHighLightAll clears
                // highlighting on every selected object.
                HighlightedObjects = new ObjectIdCollection(_objectIDs);

                using (_doc.LockDocument())
                    using (var tr = _db.TransactionManager.StartTransaction())
                {
                    var pm = new ProgressMeter();
                    pm.Start("Getting entity data".Translate());
                    pm.SetLimit(_objectIDs.Length);

                    foreach (var id in _objectIDs)
                    {
                        pm.MeterProgress();
                        // Pumps the Windows message queue so the progress meter can redraw during
                        // a long loop.
                        System.Windows.Forms.Application.DoEvents();

                        try
                        {
                            var entity = new AcEntity();
                            // For an object that is not an Entity the cast yields null; the next
                            // line then throws, and the outer catch reports the handle and skips
                            // the object.
                            var dbObject = tr.GetObject(id, OpenMode.ForRead) as Entity;

                            entity.Name = dbObject.GetType().Name;
                            entity.Handle = dbObject.Handle;

                            entity.Properties = new Dictionary<string, AcProperty>();
                            foreach (var prop in GetEntityProperties(dbObject))
                            {
                                if (prop.CanRead && !blackListGeneral.Contains(prop.Name))
                                {
                                    _ed.WriteMessage("\n" + 'ˇ' + prop.Name);

                                    try
                                    {
                                        // After the first object, only names already in
                                        // entities[0] are considered; because all kept entities
                                        // share the same keys, checking the first one stands for
                                        // checking them all.
                                        if (entities.Count == 0 || entities[0].Properties.ContainsKey(prop.Name))
                                        {
                                            var value = prop.GetValue(dbObject);
                                            // A null value on any object removes the name from
                                            // every entity read so far; this one never gets it
                                            // either, so later objects drop it through the check
                                            // above.
                                            if (value == null)
                                            {
                                                foreach (var e in entities)
                                                {
                                                    e.Properties.Remove(prop.Name);
                                                }
                                                continue;
                                            }
                                            // A name on this type's blacklist is not added here;
                                            // the intersection step below then removes it from the
                                            // earlier entities as well.
                                            if (!isOnBlackLEntityList(entity.Name, prop.Name))
                                            {
                                                var acProp = new AcProperty();
                                                acProp.obValue = value;


                                                if (prop.CanWrite == false)
                                                {
                                                    acProp.Readonly = true;
                                                }
                                                else
                                                {
                                                    acProp.Readonly = false;
                                                }


                                                entity.Properties.Add(prop.Name, acProp);
                                            }
                                        }
                                        else
                                        {
                                            foreach (var e in entities)
                                            {
                                                e.Properties.Remove(prop.Name);
                                            }
                                        }
                                    }
                                    catch (System.Exception)
                                    {
                                        // A getter that throws leaves the name out of this entity
                                        // only; the intersection step below then removes it from
                                        // the others.
                                        _ed.WriteMessage("\nEx: " + prop.Name);
                                    }
                                }
                            }

                            // Exact type match, so subclasses of BlockReference get no attribute
                            // entries.
                            if (dbObject.GetType() == typeof(BlockReference))
                            {
                                var br = (dbObject as BlockReference);
                                var atts = br.AttributeCollection;
                                if (atts != null)
                                {
                                    foreach (ObjectId attId in atts)
                                    {
                                        var att = (AttributeReference)tr.GetObject(attId, OpenMode.ForRead);
                                        if (att.IsErased || att.IsDisposed)
                                            continue;
                                        var acProp = new AcProperty();
                                        acProp.obValue = att.TextString;
                                        acProp.Readonly = false;
                                        // Attribute text is always editable; a duplicate tag makes
                                        // Add throw, which sends the whole object to the outer
                                        // catch and leaves it out of the list.
                                        entity.Properties.Add(_attPref + att.Tag, acProp);
                                    }
                                }
                            }

                            // Intersection step: every key of entities[0] that this object lacks
                            // is removed from all earlier entities, iterating a copy because
                            // entities[0] is changed in the loop. Example: a Line read first holds
                            // Layer and StartPoint; a following Circle has StartPoint blacklisted,
                            // so StartPoint is removed from the Line and only shared keys such as
                            // Layer remain.
                            if (entities.Count != 0)
                                foreach (var prop in new Dictionary<string, AcProperty>(entities[0].Properties))
                                {
                                    if (!entity.Properties.ContainsKey(prop.Key))
                                    {
                                        foreach (var e in entities)
                                        {
                                            e.Properties.Remove(prop.Key);
                                        }
                                    }
                                }

                            // Reached only when no exception hit the outer catch while reading
                            // this object.
                            entities.Add(entity);
                        }
                        catch
                        {
                            _ed.WriteMessage("\nError reading object with handle".Translate() + " " + id.Handle.ToString());
                        }
                    }
                    pm.Stop();
                    // Objects were only opened for read, so committing just ends the transaction.
                    tr.Commit();
                }
                return entities;
            }
        }



        /// <summary>
        /// Writes each AcEntity's properties back to the object with the same handle, all inside
        /// one transaction committed at the end. Failures are reported per handle or per property
        /// and the loop goes on, so one bad entry does not block the rest. The Readonly flag is not
        /// read here; whether a value can be written depends on the property's setter and the
        /// entity blacklist.
        /// </summary>
        public void PushProperties(List<AcEntity> acEntities)
        {
            using (_doc.LockDocument())
                using (var tr = _db.TransactionManager.StartTransaction())
            {
                var pm = new ProgressMeter();
                pm.Start("Applying entity data".Translate());
                pm.SetLimit(_objectIDs.Length);

                foreach (var ent in acEntities)
                {
                    pm.MeterProgress();
                    System.Windows.Forms.Application.DoEvents(); // update the status bar
                    try
                    {
                        // Resolves the handle in this database; an unknown handle throws and lands
                        // in the outermost catch.
                        ObjectId id = _db.GetObjectId(false, ent.Handle, 0);

                        try
                        {
                            // A failure to open the object is reported by the middle catch
                            // together with the handle.
                            var obj = tr.GetObject(id, OpenMode.ForWrite) as Entity;

                            foreach (var prop in ent.Properties)
                            {
                                // Any key that contains the prefix is treated as an attribute; its
                                // tag is the key with the prefix removed, compared against every
                                // attribute of the block.
                                if (prop.Key.Contains(_attPref))
                                {
                                    if (obj.GetType() == typeof(BlockReference))
                                    {
                                        foreach (ObjectId attId in (obj as BlockReference).AttributeCollection)
                                        {
                                            try
                                            {
                                                AttributeReference att = (AttributeReference)tr.GetObject(attId, OpenMode.ForWrite);
                                                if (att.Tag == prop.Key.Replace(_attPref, string.Empty))
                                                {
                                                    // The value is written through ToString, so any
                                                    // value type becomes its string form; every
                                                    // attribute with a matching tag receives it.
                                                    att.TextString = prop.Value.obValue.ToString();
                                                }

                                            }
                                            catch
                                            {
                                                _ed.WriteMessage("\nUnable to write to tag".Translate() + " " + prop.Key.Replace(_attPref, string.Empty) + " " + "at entity with handle".Translate() + " " + ent.Handle.ToString());
                                            }
                                        }
                                    }
                                    else
                                    {
                                        _ed.WriteMessage("\nCannot write attributes to non block reference entity".Translate());
                                    }
                                    // Attribute keys never reach the reflection write below.
                                    continue;
                                }
                                // Looks the key up as a public instance property of the runtime
                                // type; a name the type lacks gives null and is skipped without a
                                // message.
                                var propInfo = obj.GetType().GetProperty(prop.Key, BindingFlags.Instance | BindingFlags.Public);
                                try
                                {
                                    if (propInfo != null && propInfo.CanWrite && !isOnBlackLEntityList(ent.Name, prop.Key))
                                    {
                                        // Special case: BlockReference.Position moves all attribute text
                                        // by the same delta to preserve their relative placement.
                                        if (prop.Key == "Position" && obj is BlockReference)
                                        {
                                            var reference = obj as BlockReference;
                                            // Captured before SetValue, because afterwards
                                            // reference.Position already returns the new point.
                                            Point3d oldPosition = reference.Position;

                                            // If the stored value is not a Point3d, SetValue
                                            // throws and the catch reports the property.
                                            propInfo.SetValue(obj, prop.Value.obValue);

                                            Point3d newPosition = (Point3d)prop.Value.obValue;
                                            // For example, a block moved from (0,0,0) to (10,5,0)
                                            // shifts each attribute's position and alignment point by (10,5,0).
                                            if (!oldPosition.IsEqualTo(newPosition))
                                            {
                                                Vector3d positionDelta = oldPosition.GetVectorTo(newPosition);

                                                foreach (ObjectId attId in reference.AttributeCollection)
                                                {
                                                    try
                                                    {
                                                        AttributeReference att = (AttributeReference)tr.GetObject(attId, OpenMode.ForWrite);
                                                        att.Position = att.Position.Add(positionDelta);
                                                        // The alignment point is shifted too, so text placed
                                                        // by its alignment point moves along with the block.
                                                        Point3d oldAlignment = att.AlignmentPoint;
                                                        Point3d newAlignment = oldAlignment.Add(positionDelta);
                                                        att.AlignmentPoint = newAlignment;
                                                    }
                                                    catch
                                                    {
                                                        _ed.WriteMessage("\nUnable to move attribute at entity with handle".Translate() + " " + ent.Handle.ToString());
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            propInfo.SetValue(obj, prop.Value.obValue);
                                        }
                                    }
                                }
                                catch
                                {
                                    // propInfo is non-null here, because only the code behind the
                                    // null check can throw.
                                    _ed.WriteMessage("\nError writing property".Translate() + " " + propInfo.Name);
                                }
                            }

                        }
                        catch
                        {
                            _ed.WriteMessage("\nUnable to open object with handle".Translate() + " " + ent.Handle.ToString());
                        }
                    }
                    catch
                    {
                        _ed.WriteMessage("\nUnable to find object with handle".Translate() + " " + ent.Handle.ToString());

                    }
                }
                pm.Stop();
                tr.Commit();
            }


            // Runs after the transaction has been committed and disposed, so the changes are
            // already in the drawing when focus moves.
            RefreshDisplay();
        }

        /// <summary>
        /// Gives keyboard focus to the drawing view and then back to the form, if one is attached.
        /// </summary>
        private void RefreshDisplay()
        {
            Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();
            if (_csF != null)
            {
                _csF.Focus();
            }
        }

        /// <summary>
        /// Replaces the current highlight: it clears everything recorded, then highlights each
        /// handle in one transaction. Handles that are empty or cannot be resolved are skipped.
        /// </summary>
        public void HighLightEntities(List<string> handles)
        {
            UnHighLightAll();
            using (_doc.LockDocument())
                using (var tr = _db.TransactionManager.StartTransaction())
            {
                foreach (var handle in handles)
                {
                    HighLightEntity(tr, handle);
                }

                tr.Commit();
            }

            RefreshDisplay();

        }

        /// <summary>
        /// Parses the handle as hexadecimal, so "2A" becomes 42, then highlights that entity and
        /// records its ID. Bad hex, an unknown handle or a non-Entity object throws and is ignored,
        /// and nothing is recorded.
        /// </summary>
        void HighLightEntity(Transaction tr, string handle)
        {
            if (handle != null && handle != string.Empty)
            {
                if (HighlightedObjects == null)
                    HighlightedObjects = new ObjectIdCollection();
                try
                {
                    var entityHandle = new Handle(Convert.ToInt64(handle, 16));
                    var objectId = _db.GetObjectId(false, entityHandle, 0);
                    ((Entity)tr.GetObject(objectId, OpenMode.ForRead)).Highlight();
                    HighlightedObjects.Add(objectId);
                }
                catch
                {

                }
            }
        }
        /// <summary>
        /// Unhighlights every recorded ID, ignoring any that can no longer be opened, then clears
        /// the record. If the transaction itself fails before Clear, the IDs stay recorded for the
        /// next call.
        /// </summary>
        public void UnHighLightAll()
        {
            if (HighlightedObjects != null)
            {
                using (_doc.LockDocument())
                {
                    try
                    {
                        using (var tr = _db.TransactionManager.StartTransaction())
                        {
                            foreach (ObjectId obj in HighlightedObjects)
                            {
                                try
                                {
                                    var e = tr.GetObject(obj, OpenMode.ForRead) as Autodesk.AutoCAD.DatabaseServices.Entity;
                                    e.Unhighlight();
                                }
                                catch
                                {

                                }

                            }
                            HighlightedObjects.Clear();

                            tr.Commit();
                        }
                    }
                    catch
                    {
                    }

                }
            }
        }

        /// <summary>
        /// Prompts for a selection with focus on the drawing; when the user accepts, it replaces
        /// _objectIDs and returns true, otherwise it keeps the previous selection and returns
        /// false.
        /// </summary>
        public bool Select()
        {

            using (_doc.LockDocument())
            {
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView();


                var Result = _ed.GetSelection();
                if (Result.Status == PromptStatus.OK)
                {
                    _objectIDs = Result.Value.GetObjectIds();

                    return true;
                }
                else
                    return false;
            }
        }

        /// <summary>
        /// Takes every object in the drawing without prompting; when the status is not OK the
        /// previous selection stays.
        /// </summary>
        public void SelectAll()
        {
            var Result = _ed.SelectAll();
            if (Result.Status == PromptStatus.OK)
            {
                _objectIDs = Result.Value.GetObjectIds();
            }
        }

        /// <summary>
        /// Sets the shared static flag that marks the dialogue as open, then prompts for a
        /// selection; a cancelled prompt clears _objectIDs, so MyEntities returns nothing.
        /// </summary>
        public void Start()
        {

            _isDialogueOpened = true;


            var Result =
        _ed.GetSelection();
            if (Result.Status == PromptStatus.OK)
            {
                _objectIDs = Result.Value.GetObjectIds();
            }
            else
            {
                _objectIDs = null;
            }
        }


        /// <summary>
        /// Creates the form and links it to this controller in both directions, selects the whole
        /// drawing, then passes fileName to the form's Test.
        /// </summary>
        public void Test(string fileName)
        {
            var csF = new SpreadsheetPropertiesForm();
            csF._PSC = this;
            _csF = csF;

            var Result =
                _ed.SelectAll();
            if (Result.Status == PromptStatus.OK)
            {
                _objectIDs = Result.Value.GetObjectIds();
            }


            csF.Test(fileName);
        }

        /// <summary>
        /// Binds to the document that is active at construction; the controller keeps using that
        /// document, editor and database even if another drawing becomes active later.
        /// </summary>
        public PropertySpreadsheetController()
        {
            _doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument;
            _ed = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor;
            _db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database;

            blackListGeneral = new List<string>();
            blackListGeneral.Add("BlockName");
            blackListGeneral.Add("MaterialMapper");
            blackListGeneral.Add("EndParam");
            blackListGeneral.Add("CompoundObjectTransform");
            blackListGeneral.Add("Spline");
            blackListGeneral.Add("PlotStyleName");
            blackListGeneral.Add("StartParam");
            blackListGeneral.Add("DefaultDimensionAnchorValue");
            blackListGeneral.Add("DefaultDimensionAnchorOption");

            blackListEntity = new Dictionary<string, List<string>>();

            // Keys are runtime type names as produced by GetType().Name, the same form stored in
            // AcEntity.Name.
            blackListEntity.Add("Polyline", new List<string>() { "EndPoint", "StartPoint" });
            blackListEntity.Add("Spline", new List<string>() { "EndPoint", "StartPoint" });
            blackListEntity.Add("Ray", new List<string>() { "StartPoint" });
            blackListEntity.Add("Table", new List<string>() { "NumColumns", "NumRows" });
            blackListEntity.Add("Helix", new List<string>() { "EndPoint" });
            blackListEntity.Add("Arc", new List<string>() { "EndPoint", "StartPoint" });
            blackListEntity.Add("Circle", new List<string>() { "EndPoint", "StartPoint" });
            blackListEntity.Add("MText", new List<string>() {
                "ContentsRTF",
                 "BlockEnd",
"BlockBegin",
"AlignChange",
"StackStart",
"ParagraphBreak",
"LineBreak",
"TrackChange",
"ObliqueChange",
"WidthChange",
"HeightChange",
"FontChange",
"ColorChange",
"StrikethroughOff",
"StrikethroughOn",
"UnderlineOff",
"UnderlineOn",
"OverlineOff",
"OverlineOn",
"NonBreakSpace",
            });
        }
    }
}
