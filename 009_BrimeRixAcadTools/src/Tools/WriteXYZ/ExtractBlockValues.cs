/*
 * Collects point rows for export from two sources: block references selected in model space and
 * points picked on screen. Rows are kept in blockListParam, and the ObjectIds of the blocks they
 * came from are kept in acObjIdCol. Tool prompts for a selection and hands it to
 * DataExtractionInternal, which reads every block in one transaction, formats its insertion point,
 * gathers attribute tags into attTags and fills name and elevation through ListData. The
 * IncludeALL flag in dataForForm decides whether rows are added at once or checked for duplicates
 * first; it starts true and is set false after each pass. RefreshTool and RecollectTags rebuild
 * rows and tags from the stored ids, and the JSON methods load or save the PropertyNames settings
 * that drive tag lookup and number precision.
 */
namespace BrimeRix.Acad.Tools.Tools.WriteXYZ
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Autodesk.AutoCAD.ApplicationServices;
    using Autodesk.AutoCAD.DatabaseServices;
    using Autodesk.AutoCAD.EditorInput;
    using Newtonsoft.Json.Mitero;
    using File = System.IO.File;
    using System.Globalization;
    using AcAp = Autodesk.AutoCAD.ApplicationServices.Core.Application;
    using Mitero.Translations; 

    /// <summary>
    /// Groups a named set of rows.
    /// </summary>
    public class PropertyTemplates
    {
        public string TemplateName;
        public List<BlockDataParameters> ParamList;
    }
    /// <summary>
    /// State shared between the extractor and its caller: whether the configured name and elevation
    /// tags were found, the IncludeALL switch for duplicate checking, and the next default name for
    /// picked points.
    /// </summary>
    public class DataForForm
    {
        public bool UserNameTagValid;
        public bool UserElevationTagValid;
        public int UserNameTagIndex;
        public int UserElevationTagIndex;
        /// <summary>
        /// True means the next extraction adds every row without asking. DataExtractionInternal and
        /// RefreshTool set it false when they finish, and answering All in a duplicate prompt sets
        /// it true again.
        /// </summary>
        public bool IncludeALL = true;
        /// <summary>
        /// Supplies the default name offered for each picked point. It is incremented before the
        /// user answers, so typing a different name still advances it; defaults run 1, 2, 3
        /// whatever is entered.
        /// </summary>
        public int PickedPointName = 1;
    }

    public class ExtractBlockValues
    {
        /// <summary>
        /// Captured once when the object is built, so every later call works on the document that
        /// was active at that moment.
        /// </summary>
        Document acDoc = AcAp.DocumentManager.MdiActiveDocument;
        Editor acDocEd = AcAp.DocumentManager.MdiActiveDocument.Editor;
        public List<BlockDataParameters> blockListParam = new();
        public List<BlockDataParameters> blockListParamC = new();
        public PropertyNames propNames = new();
        public List<string> attTags = new();
        /// <summary>
        /// Ids of the blocks whose rows were added; picked points have no id and are never stored
        /// here. RefreshTool and RecollectTags rebuild from this collection.
        /// </summary>
        ObjectIdCollection acObjIdCol = new();
        public DataForForm dataForForm = new();

        /// <summary>
        /// The first run of the Tool -> the Tool is being called and initializing the First Run setting as refresh
        /// </summary>
        public void Tool()
        {
            Database db = acDoc.Database;
            //Clear the list if the tool is run AGAIN
            attTags.Clear();
            // Only the rows are discarded; acObjIdCol keeps its ids. On a later run with
            // IncludeALL false, the first block of the new selection is therefore checked against
            // ids from the earlier run.
            blockListParam.Clear();
            try
            {

                PromptSelectionOptions options = new PromptSelectionOptions();
                // The capitals in "POints" mark the letters the user can type as a shortcut.
                // Entering the keyword runs OnKeywordInput while the selection prompt is still
                // open.
                options.Keywords.Add("POints", "POints".Translate());
                string kws = options.Keywords.GetDisplayString(true);
                //Prompt to add blocks to list.

                options.MessageForAdding = "\nAdd blocks to selection or".Translate() + " " + kws;
                options.MessageForRemoval = "\nRemove blocks from selection or".Translate() + " " + kws;
                options.KeywordInput += OnKeywordInput;

                // DXF code 0 limits the selection to INSERT entities, which are block references.
                // Code 410 limits it to entities whose layout is Model, so paper-space blocks
                // cannot be picked.
                SelectionFilter filter = new SelectionFilter(new TypedValue[] {
                   new TypedValue(0, "INSERT"),
                    new TypedValue(410, "Model")
                });

                PromptSelectionResult result = acDocEd.GetSelection(options, filter);
                // A cancelled or empty selection leaves the row list cleared and adds nothing.
                if (result.Status == PromptStatus.OK)
                {
                    DataExtractionInternal(result);
                }
            }

            catch (System.Exception e)
            {
                // Any exception is reported as a command-line message instead of propagating out
                // of the command.
                acDocEd.WriteMessage(e.Message);
            }
        }
        /// <summary>
        /// Refreshing the Values in the List and also the AttributeTags
        /// </summary>
        public void RefreshTool()
        {
            
            Database db = acDoc.Database;
            // Forcing IncludeALL true makes every stored id produce a row without duplicate
            // prompts. Rows are appended to whatever blockListParam already holds.
            dataForForm.IncludeALL = true;
            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                foreach (ObjectId id in acObjIdCol)
                {
                    BlockDataParameters paramList = new();
                    // An id that is not a block reference still yields an empty row, because the
                    // add below runs for every id.
                    if (id.ObjectClass.Name == "AcDbBlockReference")
                    {
                        BlockReference block = (BlockReference)tr.GetObject(id, OpenMode.ForRead);
                        ExtractBlkRefData(block, paramList);
                        if (block.AttributeCollection.Count != 0)
                        {
                            AttributeCollection attColl = block.AttributeCollection;
                            // All tags of the block are collected before any attribute is read,
                            // because ListData falls back to positions in the sorted tag list and
                            // needs this block's tags present.
                            foreach (ObjectId atts in attColl)
                            {
                                CollectTags(atts, tr);
                            }
                            foreach (ObjectId attd in attColl)
                            {
                                ListData(attd, tr, paramList);
                            }
                        }
                        else
                        {
                            // A block without attributes takes the block's name as its point name
                            // and gets no elevation.
                            paramList.name = block.Name;
                        }
                    }
                    if (dataForForm.IncludeALL)
                    {
                        blockListParam.Add(paramList);
                    }
                    else
                    {
                        if(blockListParam.Count != 0)
                        {
                            paramList = CheckForDuplicates(paramList);
                        }
                        else
                        {
                            paramList= CheckForDuplicates(paramList, id);
                        
                        }
                        if (!paramList.IsDuplicate)
                        {
                            blockListParam.Add(paramList);
                        }
                    }

                }
                dataForForm.IncludeALL = false;
            }
        }

        /// <summary>
        /// Change taking the information from the Attribute Tags from the user. For quicker Extraction
        /// </summary>
        /// <param name="AttTag1"> Attribute Tag 1 Name</param>
        /// <param name="AttTag2">Attribute Tag 2 Name</param>
        public void ChangeTagsForExtraction(string AttTag1, string AttTag2)
        {
            // Changes the tags only in the in-memory settings; nothing reaches the JSON file until
            // WriteJsonSettings runs. The valid flags are set without checking that any block
            // carries these tags.
            propNames.AttributeName = AttTag1;
            propNames.AttributeElevation = AttTag2;
            dataForForm.UserNameTagValid = true;
            dataForForm.UserElevationTagValid = true; 
        }
        /// <summary>
        /// Json read tryer -> if there is no Json file to read then it will generate them
        /// </summary>
        public void TryReadJson()
        {
            // When no settings file exists, the constructor defaults of PropertyNames are saved,
            // so the next call finds a file.
            if (!ImportJsonData())
            {
                WriteJsonSettings();
            }
        }
        /// <summary>
        /// Remove the object ID when deleting the object from the List
        /// </summary>
        /// <param name="handle">Displayed handle for the database</param>
        public void RemoveObjectId(Handle handle)
        {
            // Turns the handle back into an id in the current database. Only acObjIdCol changes;
            // the matching row in blockListParam is left in place.
            ObjectId id = acDoc.Database.GetObjectId(false, handle, 0);
            acObjIdCol.Remove(id);
        }
        /// <summary>
        /// Collects the attribute tags again for further use
        /// </summary>
        public void RecollectTags()
        {

            // Rebuilds attTags from the stored blocks, so tags that only removed blocks had drop
            // out. With no stored ids the list is simply emptied.
            if (acObjIdCol.Count != 0)
            {
                attTags.Clear();
                using (Transaction tr = acDoc.Database.TransactionManager.StartTransaction())
                {
                    foreach (ObjectId id in acObjIdCol)
                    {
                        BlockReference block = (BlockReference)tr.GetObject(id, OpenMode.ForRead);
                        foreach (ObjectId attds in block.AttributeCollection)
                        {
                            CollectTags(attds, tr);
                        }
                    }
                }
            }
            else
            {
                attTags.Clear();
            }
        }
        /// <summary>
        /// A reset to IsDuplicate value
        /// </summary>
        public void ResetDuplicates()
        {
            for (int i = 0; i < blockListParam.Count; i++)
            {
                blockListParam[i].IsDuplicate = false;
            }
        }
        /// <summary>
        /// Used when deleting all the values from the list
        /// </summary>
        public void ClearList()
        {
            // Both collections are emptied together, so the id-based duplicate check cannot match
            // blocks that are no longer listed.
            blockListParam.Clear();
            acObjIdCol.Clear(); 
        }
        /// <summary>
        /// Write the Json settings
        /// </summary>
        public void WriteJsonSettings()
        {
            // Saves the whole PropertyNames object as indented JSON under the user's roaming
            // application data folder: tags, column labels, precision, delimiter and order.
            string json = JsonConvert.SerializeObject(this.propNames, Formatting.Indented);
                string appDataFolder = global::System.Environment.GetFolderPath(global::System.Environment.SpecialFolder.ApplicationData);

                string toolSettingsFolder = appDataFolder + @"\BrimeRix";
                // CreateDirectory returns without error when the folder already exists, so the
                // folder is only created on the first save.
                System.IO.Directory.CreateDirectory(toolSettingsFolder);

                File.WriteAllText(toolSettingsFolder + @"\BrimeRixWriteXYZ.json", json);
        }
        /// <summary>
        /// Import the values from the Json file (if there are any)
        /// </summary>
        bool ImportJsonData()
        {
            string path = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            path += @"\BrimeRix\BrimeRixWriteXYZ.json";

            if (File.Exists(path))
            {
                // The object read from the file replaces propNames as a whole. The method returns
                // false only when the file does not exist.
                propNames = JsonConvert.DeserializeObject<PropertyNames>(File.ReadAllText(path));
                return true;
            }

            return false;
        }
        /// <summary>
        /// Extracts The easting andnorthings from the block
        /// </summary>
        /// <param name="BR">Block values</param>
        /// <param name="paramList">paramList -> add the block values to the param list</param>
        void ExtractBlkRefData(BlockReference BR, BlockDataParameters paramList)
        {
            // Builds a fixed-point format from the precision; Precision 3 gives "F3", so an X of
            // 1234.56789 becomes "1234.568". Invariant culture keeps a dot as decimal separator
            // whatever the system locale.
            var format = "F" + propNames.Precision.ToString();
            paramList.handle = BR.Handle.ToString();
            // The Y of the insertion point is stored as northing and the X as easting.
            paramList.northing = BR.Position.Y.ToString(format, CultureInfo.InvariantCulture);
            paramList.easting = BR.Position.X.ToString(format, CultureInfo.InvariantCulture);
        }
        /// <summary>
        /// Initiating the DataExtraction -> public
        /// </summary>
        /// <param name="result">Selection results</param>
        public void DataExtraction(PromptSelectionResult result)
        {
            // Lets a caller send a selection made elsewhere through the same path that Tool uses.
            DataExtractionInternal(result);
        }
        /// <summary>
        /// Data Extraction Internal
        /// </summary>
        void DataExtractionInternal(PromptSelectionResult result)
        {
            // One transaction covers the whole selection. Objects are only opened for reading, so
            // it is disposed without a commit.
            using (Transaction tr = acDoc.Database.TransactionManager.StartTransaction())
            {
                foreach (SelectedObject selObj in result.Value)
                {
                    BlockDataParameters paramList = new();
                    ObjectId selOb = selObj.ObjectId;
                    if (selOb.ObjectClass.Name == "AcDbBlockReference")
                    {
                        BlockReference block = (BlockReference)tr.GetObject(selOb, OpenMode.ForRead);
                        ExtractBlkRefData(block, paramList);
                        if (block.AttributeCollection.Count != 0)
                        {
                            AttributeCollection attColl = block.AttributeCollection;
                            foreach (ObjectId atts in attColl)
                            {
                                CollectTags(atts, tr);
                            }
                            foreach (ObjectId attd in attColl)
                            {
                                ListData(attd, tr, paramList);
                            }
                        }
                        else
                        {
                            paramList.name = block.Name;
                        }
                    }
                    // While IncludeALL is true, the row and its id are added without checks. That
                    // holds on a first extraction and for the rest of a selection after the user
                    // answers All.
                    if (dataForForm.IncludeALL)
                    {
                        blockListParam.Add(paramList);
                        acObjIdCol.Add(selOb);
                    }
                    else
                    {
                        // If rows are already listed, duplicates are found by comparing handles.
                        // If the list is empty, the check falls back to the stored ids, which can
                        // still hold blocks from an earlier run.
                        if(blockListParam.Count != 0)
                        {
                            paramList = CheckForDuplicates(paramList);

                        }
                        else
                        {
                            paramList = CheckForDuplicates(paramList, selOb);
                        }
                        // A row is kept only if the check left IsDuplicate false, and its id is
                        // recorded only for kept rows.
                        if (!paramList.IsDuplicate)
                        {
                            blockListParam.Add(paramList);
                            acObjIdCol.Add(selOb);
                        }
                    }
                   
                }
                // Reset once the whole selection is processed, so an All answer affects only the
                // remaining blocks of this selection.
                dataForForm.IncludeALL = false;
            }
        }
        /// <summary>
        /// Triggers the AddPoints method
        /// </summary>
        void OnKeywordInput(object sender, SelectionTextInputEventArgs e)
        {

            // Point picking repeats while AddPointData reports OK. That happens when an entry
            // fails after a good pick, such as an elevation that is not a number, and puts the
            // user straight back into picking.
            PromptStatus status;
            do
            {
                status = AddPointData();
            }
            while (status == PromptStatus.OK);
            // The throw runs every time picking ends, so this handler never returns normally to
            // the selection prompt.
            throw new Exception("point");
        }
        /// <summary>
        /// Create a custom point and asign it values from the screen + user input
        /// </summary>
        PromptStatus AddPointData()
        {
            Database db = acDoc.Database;
            // Overwritten by each pick, so the returned status is that of the last GetPoint call.
            PromptStatus status = new();
            try
            {
                // The loop has no normal exit. Every way out is an exception caught below: either
                // the UserBreak raised on Enter, Escape or a failed pick, or a failure while
                // reading the name or elevation.
                while(true) { 
                    BlockDataParameters paramList = new();
                    PromptPointOptions pro = new ("Pick a point:".Translate());
                    pro.AllowNone = true;
                    PromptPointResult result = acDocEd.GetPoint(pro);
                    status = result.Status;

                    // AllowNone lets Enter end picking. If a break is pending while the pick
                    // itself returned OK, the returned status is still OK and OnKeywordInput
                    // starts picking again.
                    if (HostApplicationServices.Current.UserBreak() || status != PromptStatus.OK)
                    {
                        throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.UserBreak, "ESCAPE pressed".Translate());
                    }

                    var format = "F" + propNames.Precision.ToString();
                    paramList.easting = result.Value.X.ToString(format, CultureInfo.InvariantCulture);
                    paramList.northing = result.Value.Y.ToString(format, CultureInfo.InvariantCulture);

                    PromptStringOptions strOption = new ("\nEnter a name for picked point:".Translate());
                    strOption.DefaultValue = dataForForm.PickedPointName.ToString();
                    dataForForm.PickedPointName++;
                    PromptResult pResult = acDocEd.GetString(strOption);
                    paramList.name = pResult.StringResult;

                    PromptStringOptions strOptionZ = new ("\nEnter elevation for picked point:".Translate());
                    strOptionZ.DefaultValue = result.Value.Z.ToString();
                    double v = Convert.ToDouble(acDocEd.GetString(strOptionZ).StringResult);
                    paramList.elevation = v.ToString(format, CultureInfo.InvariantCulture);

                    // Picked points carry this marker instead of a real handle and get no entry in
                    // acObjIdCol, so refreshing from stored ids does not recreate them.
                    paramList.handle = "Picked_Point";

                    blockListParam.Add(paramList);
                }

            }
            catch (System.Exception e)
            {
               
                // The UserBreak message also lands here, which is how the end of picking is
                // reported.
                acDocEd.WriteMessage(e.Message);
            }
            return status;
        }
        /// <summary>
        /// Collect the Attribute Tags - > used in Refresh Tool
        /// </summary>
        void CollectTags(ObjectId attid, Transaction tr)
        {
            AttributeReference attd = tr.GetObject(attid, OpenMode.ForRead) as AttributeReference;
            // Each tag is kept once, in order of first appearance, until ListData sorts the list.
            if (!attTags.Contains(attd.Tag.ToString()))
            {
                attTags.Add(attd.Tag.ToString());
            }
        }
        /// <summary>
        /// Insert the block datas values to the param list
        /// </summary>
        /// <param name="attid"> Attribute ID</param>
        /// <param name="tr">transaction manager</param>
        /// <param name="paramList">BlockparametersList</param>
        BlockDataParameters ListData(ObjectId attid, Transaction tr, BlockDataParameters paramList)
        {
            AttributeReference attd = tr.GetObject(attid, OpenMode.ForRead) as AttributeReference;
            // Sorting before each lookup makes the fallbacks below choose tags alphabetically.
            // Because attTags holds tags from every block processed so far, a fallback can depend
            // on earlier blocks.
            attTags.Sort();
            // If the configured name tag is among the collected tags, only an attribute with that
            // tag sets the name. Otherwise the alphabetically first tag is used; for example, tags
            // B, A, C with no match take the name from A.
            if (attTags.Contains(propNames.AttributeName))
            {
                dataForForm.UserNameTagValid = true;
                if (attd.Tag.ToString() == propNames.AttributeName && attd.TextString != null)
                {
                    paramList.name = attd.TextString;
                }
            }
            else
            {
                if (attd.Tag.ToString() == attTags[0])
                {
                    paramList.name = attd.TextString;

                }
            }
            // Elevation follows the same pattern, with the second sorted tag as fallback when
            // there are at least two tags; tags A, B, C take elevation from B.
            if (attTags.Contains(propNames.AttributeElevation))
            {
                dataForForm.UserElevationTagValid = true;
                if (attd.Tag.ToString() == propNames.AttributeElevation)
                {
                    try
                    {
                        var value = Convert.ToDouble(attd.TextString);
                        var format = "F" + propNames.Precision.ToString();
                        paramList.elevation = value.ToString(format, CultureInfo.InvariantCulture);

                    }
                    catch
                    {
                        paramList.elevation = attd.TextString;
                    }
                }
            }
            else
            {
                if (attTags.Count > 1 && attd.Tag.ToString() == attTags[1])
                {
                    // Fallback values are copied as written, without precision formatting.
                    paramList.elevation = attd.TextString;
                }

            }
            // Returns the same object it was given, already updated in place.
            return paramList;
        }
        /// <summary>
        /// Check for duplicates when extracting
        /// </summary>
        /// <param name="paramList">Extracted Datas</param>
        /// <returns>returns datalist</returns>
        BlockDataParameters CheckForDuplicates(BlockDataParameters paramList)
        {
            // Compares the new row's handle with every listed row and asks the user about each
            // match. No is the default answer, and a cancelled prompt marks the row as a
            // duplicate.
            for (int i = 0; i < blockListParam.Count; i++)
            {
                if (blockListParam[i].handle == paramList.handle)
                {
                    PromptKeywordOptions strOptionC = new ("\nBlock with handle".Translate() + " " + paramList.handle.ToString() + " " + "already exists in the list. Would you like to add it?[Add ALL duplicates/Yes/No]".Translate());
                    strOptionC.Keywords.Add("No", "No".Translate());
                    strOptionC.Keywords.Add("Yes", "Yes".Translate());
                    strOptionC.Keywords.Add("All", "All".Translate());
                    strOptionC.Keywords.Default = "No";
                    PromptResult resultC = acDocEd.GetKeywords(strOptionC);
                    if (resultC.Status == PromptStatus.OK)
                    {
                        switch (resultC.StringResult)
                        {
                            case "All":
                                dataForForm.IncludeALL = true;
                                return paramList;
                            case "No":
                                paramList.IsDuplicate = true;
                                // Scanning continues after No, so another row with the same handle
                                // prompts again. A later Yes or All then returns the row with
                                // IsDuplicate still true from the earlier answer.
                                continue;
                            case "Yes":
                                return paramList;

                        }
                    }
                    else
                    {
                        paramList.IsDuplicate = true;
                        return paramList;
                    }

                }
            }
            return paramList;
        }
        /// <summary>
        /// Check for duplicates when extracting
        /// </summary>
        /// <param name="paramList">Extracted Datas</param>
        /// <param name="id">Object id</param>
        /// <returns>returns datalist</returns>
        BlockDataParameters CheckForDuplicates(BlockDataParameters paramList, ObjectId id)
        {
            // Used when no rows are listed yet, so there are no handles to compare; instead the
            // block's id is looked up among the stored ids. No marks the row as a duplicate, All
            // turns off further checks, and a cancelled prompt also marks a duplicate.
            if (acObjIdCol.Contains(id))
            {
                if (acObjIdCol.Count != 0)
                {
                    PromptKeywordOptions strOptionC = new ("\nBlock with handle".Translate() + " " + paramList.handle.ToString() + " " + "already exists in the list. Would you like to add it?[Add ALL duplicates/Yes/No]");
                    strOptionC.Keywords.Add("No", "No".Translate());
                    strOptionC.Keywords.Add("Yes", "Yes".Translate());
                    strOptionC.Keywords.Add("All", "All".Translate());
                    strOptionC.Keywords.Default = "No";
                    PromptResult resultC = acDocEd.GetKeywords(strOptionC);
                    if (resultC.Status == PromptStatus.OK)
                    {
                        switch (resultC.StringResult)
                        {
                            case "All":
                                dataForForm.IncludeALL = true;
                                return paramList;
                            case "No":
                                paramList.IsDuplicate = true;
                                break;
                            case "Yes":
                                return paramList;
                        }
                    }
                    else
                    {
                        paramList.IsDuplicate = true;
                        return paramList;
                    }
                }
            }
           return paramList;
        }
      
    }
}
