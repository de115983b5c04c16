using Newtonsoft.Json;
using System;
using FenbeRo;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using UINext.UnDo;

namespace ModelMaker;

/// <summary>
/// For working with .obzs, .obxs etc.
/// </summary>
public static class OBZLoadSave  // For working with .obzs, .obxs etc.
{
    internal static FenbeRo.IProject Clone(Models.Project project)
    {
        return FromJsonString(ToJson(project), fullProject: true);
    }

    /// <summary>
    ///  Should be called only from within UI class, since we need to make updates slowly for large projects. Returns the saved filepath, or "" if none.
    /// </summary>
    internal static string Save(FenbeRo.IProject project, string filePath, string password)
    {
        string json;
        bool suppress = UIGlobals.SuppressAlerts;
        try
        {
            UIGlobals.SuppressAlerts = true;
            json = ToJson(project);
        }
        finally
        {
            UIGlobals.SuppressAlerts = suppress;
        }
        var ext = System.IO.Path.GetExtension(filePath) ?? ""; // for models, obc for components
        switch (ext)
        {
            case ".obz" when string.IsNullOrEmpty(password) || ext == ".obx": // .obx is a cleartext option
            case ".obx" when string.IsNullOrEmpty(password) || ext == ".obx":
            case ".tmp" when string.IsNullOrEmpty(password) || ext == ".obx":
            case ".obc" when string.IsNullOrEmpty(password) || ext == ".obx":
            case ".obm":
                {
                    return saveNoPassword(json, filePath);
                }
            case ".obz":
            case ".tmp":
            case ".obc":
                {
                    return saveWithPassword(json, filePath, password);
                }
            default:
                return "";
        }
    }
    private static string saveWithPassword(string json, string filePath, string password)
    {
        string compressedJSon = StringCompressor.CompressString(json);

        var tES = new RijndaelExample(password);
        try
        {
            tES.EncryptStringToFile(compressedJSon, filePath);
            return filePath;
        }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
        {
            return "";
        }
    }

    private static string saveNoPassword(string json, string filePath)
    {
        // .obx and .obm are the cleartext forms, which LoadAsync reads as plain JSON.
        var ext = System.IO.Path.GetExtension(filePath);
        string text = ext == ".obx" || ext == ".obm" ? json : StringCompressor.CompressString(json);
        try
        {
            System.IO.File.WriteAllText(filePath, text);
            return filePath;
        }
        catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
        {
            return "";
        }
    }

    internal static async Task<Models.Project?> LoadAsync(string filePath, bool fullProject)
    {
        var ext = System.IO.Path.GetExtension(filePath) ?? ""; // for models, obc for components
        string json;
        switch (ext)
        {
            case ".obz" or ".obc":
                {
                    string compressedText = File.ReadAllText(filePath);
                    try
                    {
                        json = StringCompressor.DecompressString(compressedText);
                    }
                    catch (Exception ex)
                    {
                        {
                            RijndaelExample tES = new RijndaelExample();
                            string compressedText1 = await tES.DecryptStringFromFileAsync(filePath);
                            json = await Task.Run(() =>
                            {
                                return StringCompressor.DecompressString(compressedText1);
                            });
                        }
                    }
                    break;
                }
            case ".obx" or ".obm":
                {
                    using (StreamReader sr = new StreamReader(filePath))
                    {
                        json = await sr.ReadToEndAsync();
                    }
                    break;
                }
            default:
                Messaging.ShowAlert("That is not a valid Openbox file name");
                return null;
        }

        return await Task.Run<Models.Project?>(() => FromJsonString(json, fullProject));
    }

    internal static string ToJson(FenbeRo.IProject project, JsonSerializerSettings? settings = null)
    {
        if (settings == null)
            settings = JSONForUndo.DefaultJSONSettings();

        UIGlobals.ExportingToJSon = true;
        string? v = JsonConvert.SerializeObject(project, settings);
        UIGlobals.ExportingToJSon = false;
        return v;
    }

    private static string loadEncrypted(string filePath)
    {
        var tES = new RijndaelExample();
        string compressedJson;
        try
        {
            compressedJson = tES.DecryptStringFromFile(filePath);
            if (string.IsNullOrEmpty(compressedJson))
            {
                Messaging.ShowAlert(filePath + " seems to be an empty file.");
                return null;
            }
        }
        catch (System.Security.Cryptography.CryptographicException) // with DecryptStringFromFile , this this all cryptograhic errors, including password
        {
            tES = null;
            return null;
        }
        catch (System.IO.FileNotFoundException)
        {
            Messaging.ShowAlert("Could not find the file '" + filePath + "'. Please check that it exists and you have permission to access it.");
            return null;
        }
        catch(System.IO.DirectoryNotFoundException) // e.g. trying to access a cloud file
        {
            Messaging.ShowAlert("Could not find the directory or folder containing '" + filePath + "'. Please check that it exists and you have permission to access it. You may also see this error when trying to access a file on a cloud service such as OneDrive, when you have no internet connection.");
            return null;
        }
        catch(System.IO.IOException ex)
        {
            if (ex.Message.Contains("cloud file provider"))
            {
                Messaging.ShowAlert("Could not find the file because of a cloud issue. This frequently occurs with OneDrive when you are using 'Files on Demand'. Please try saving a local copy of the file and trying again.");
                Telemetry.SubmitLog($"{ex.Message} when trying to load {filePath}");
                return null;
            }
            else if(ex.Message.Contains("used by another process"))
            {
                Telemetry.SubmitIssue("Could not access this file because it was in use: " + filePath, null);
                return null;
            }
            else throw; // all cloud issues are IO issues, according to the doc
        }
        catch (Exception ex)
        {
            Telemetry.ReportException(ex);
            return null;
        }
        return StringCompressor.DecompressString(compressedJson);
    }


    internal static FenbeRo.IProject? LoadFromJson(string filePath, bool fullProject, bool enableRecoveryBackup)
    {
        string json;
        FenbeRo.IProject? proj;
        string? ext = Path.GetExtension(filePath) ?? ""; // for models, obc for components
        if (ext == ".obz" || ext == ".obc" || ext == ".obx" || ext == ".obm")
        {
            json = File.ReadAllText(filePath);
            proj = FromCompressedJsonString(json, fullProject) as FenbeRo.IProject;
            if (proj == null)
            {
                proj = FromJsonString(json, fullProject) as FenbeRo.IProject;
                if (proj == null)
                {
                    json = loadEncrypted(filePath);
                    proj = FromJsonString(json, fullProject) as FenbeRo.IProject;
                }
            }
        }
        else
        {
            Messaging.ShowAlert("That is not a valid Openbox file name");
            return null;
        }
        if (proj == null)
        {
            Telemetry.SubmitIssue("Could not load " + filePath);
            Messaging.ShowAlert("Could not load the file " + filePath + ". Please check that it is a valid Openbox file.");
            return null;
        }

        // Fix the file path, in case it has been moved.
        proj.FilePath = filePath;

        //update the application level standard number formats if colourations have changed
        if (proj.StandardNumberFormats != null)
        {
            foreach (var pair in proj.StandardNumberFormats)
            {
                FenbeRo.StyleApplier.ModifyStandardNumberFormat(pair.Key, pair.Value);
            }
        }

        if (fullProject)
            refreshLinks(proj);

        proj.UpdateNodeColours(!fullProject);

        if (enableRecoveryBackup)
        {
            // enable recovery backup etc. for a new project - not a project we have just finished refreshing components for
            proj.TurnOnRecoveryBackup();  
        }

        return proj;
    }

    internal static void refreshLinks(FenbeRo.IProject project)
    {
        if (project.Nodes == null)
            return;
        foreach (var incomingNode in project.EquationNodes().ToList()) // copy needed as we sometimes call methods that add or remove nodes
        {
            DiagramValidator.MakeEquationLinksConsistentWithDiagram(incomingNode);
        }
    }

    public static Models.Project? FromCompressedJsonString(string compressedJson, bool fullProject, JsonSerializerSettings settings = null)
    {
        string rawJson;
        try
        {
            rawJson = StringCompressor.DecompressString(compressedJson);
        }
        catch (Exception ex)
        {
            return null;
        }
        return FromJsonString(rawJson, fullProject, settings);
    }

    /// <summary>
    /// Public for testing purposes - does not proceed to validate links
    /// </summary>
    public static Models.Project? FromJsonString(string json, bool fullProject, JsonSerializerSettings settings = null)
    {
        if (settings == null)
            settings = JSONForUndo.DefaultJSONSettings();

        Models.Project? project;
        var tmpPauseUpdates = UIGlobals.PauseUpdates;
        try
        {
            UndoManager.Instance.PushActiveState(false); // never undoing this
            UIGlobals.PauseUpdates = true;
            project = JsonConvert.DeserializeObject<Models.Project>(json, settings);
        }
        catch (Exception ex)
        {
            return null;
        }
        finally
        {
            UIGlobals.PauseUpdates = tmpPauseUpdates;
            UndoManager.Instance.PopActiveState();
        }
        if (project == null)
            return null;

        // Check all dimensionless units are represented by a Unit
        project.ApplyDimensionlessUnitWords(false);

        // Replace incorrectly used 'OPENINGVALUE()' methods with 'BEG()'
        replaceOpeningValueWithBeg(project);

        // If there are report lines that reference nodes that are not further down the .Nodes list, ie those that are
        // lost via deserialisation and not restored, fix this:
        reportLinesWithAssociatedNodesNotOnDiag(project);

        // Remove null report lines
        tidyReportLines(project);

        // Delete extra time nodes (only 1 is allowed for each TimeItem)
        tidyTimeNodes(project);

        // top-level group nodes must not have a .Group
        tidyFloatingGroupNodes(project);

        if (fullProject)
        {
            try
            {
                DiagramValidator.ValidateStandardTimeItems(project, null, false, false);
            }
            catch (Exception)
            {
            }
        }

        removeReportNodesAsNoLongerRelevant(project);

        removedOrphanNodes(project);

        // Correct nodes that had a grouping.start/end that was not found by serialization
        moveNodesInNoGroup(project);

        if (fullProject)
            project.EnsurePredefinedNodes();

        if (!fullProject)
            project.UpdateNodeColours(true);

        return project;
    }

    /// <summary>
    /// ReferencedNodes will be null (not serialized), so we need to go through and set them. If they are not serialized because they are 
    /// no longer in the schematic, we need to delete those report lines object.
    /// </summary>
    /// <exception cref="ArgumentNullException"></exception>
    private static void reportLinesWithAssociatedNodesNotOnDiag(Models.Project project)
    {
        if (project == null)
            throw new ArgumentNullException("project");

        if (project.Reports == null)
            return; // some components etc

        var allGroupNodes = project!.Nodes.OfType<FenbeRo.IGroupNode>().ToList();
        foreach (var report in project.Reports)
        {
            if (report != null && report.ReportLines != null)
            {
                report.RemoveNullReportLines();
                foreach (var tLine in report.ReportLines)
                {
                    if (tLine != null && tLine.AssociatedSchematicNode != null && tLine.AssociatedSchematicNode.Parent == null)
                    {
                        var matchingGroupNode = allGroupNodes.Where(x => x.FullyQualifiedName == tLine.AssociatedSchematicNode.NameOfGroup).FirstOrDefault();
                        if (matchingGroupNode != null)
                        {
                            tLine.AssociatedSchematicNode.MoveToGroup(matchingGroupNode);
                            ((FenbeRo.IProjectItem)tLine.AssociatedSchematicNode).Parent = project;
                        }
                    }
                }
            }
        }
    }

    private static void moveNodesInNoGroup(Models.Project project)
    {
        var allGroupNodes = project.Nodes.OfType<FenbeRo.IGroupNode>().ToList();

        // first looks for equations in no group
        foreach (var item in project.Nodes.OfType<FenbeRo.IEquationNode>())
        {
            if (item.Group == null)
            {
                var matchingGroupNode = allGroupNodes.Where(x => x.FullyQualifiedName == item.NameOfGroup).FirstOrDefault();
                if (matchingGroupNode != null)
                {
                    item.MoveToGroup(matchingGroupNode);
                }
            }
        }

        // then groups that are not attached
        foreach (var item in allGroupNodes)
        {
            if (item.Group == null && !project.TopLevelNodes.Contains(item))
            {
                var matchingGroupNode = allGroupNodes.Where(x => x.FullyQualifiedName == item.NameOfGroup).FirstOrDefault();
                if (matchingGroupNode != null)
                {
                    item.MoveToGroup(matchingGroupNode);
                }
            }
        }
    }

    private static void replaceOpeningValueWithBeg(Models.Project project)
    {
        var allEquations = project.EquationNodes();
        if (allEquations == null)
            return;

        foreach (var eqNode in allEquations.Where(x => !string.IsNullOrEmpty(x.EquationOBXInternal) && x.EquationOBXInternal.Contains("OPENINGVALUE()")).ToList())
        {
            // Do a simple replacement
            eqNode.EquationOBXInternal = eqNode.EquationOBXInternal.Replace("OPENINGVALUE()", "BEG()");
        }
    }

    private static void removeReportNodesAsNoLongerRelevant(Models.Project project)
    {
        foreach (var item in project.Nodes.OfType<FenbeRo.IReport>().ToList())
        {
            project.Nodes.Remove((FenbeRo.INode)item);
        }
    }


    private static void tidyFloatingGroupNodes(Models.Project project)
    {
        var badNodes = project.Nodes.OfType<FenbeRo.IGroupNode>().Where(x => x.Group == null).ToList();
        foreach (var badNode in badNodes)
        {
            if (!project.TopLevelNodes.Contains(badNode))
            {
                project.TopLevelNodes.Add(badNode); // i.e. we expect top-level nodes to have .Group == null
            }
        }
    }

    private static void removedOrphanNodes(FenbeRo.IProject parent)
    {
        var orphanNodes = parent.Nodes.Where(x => x.Parent == null).ToList();
        if (orphanNodes.Any())
        {
            foreach (var item in orphanNodes)
            {
                item.Parent = parent; // turns out this is necessary for some OBXs saved a long time ago.
            }
        }
    }

    /// <summary>
    /// Removes extra Time nodes - should only be one node for any TimeItem
    /// </summary>
    private static void tidyTimeNodes(Models.Project project)
    {
        if (project == null)
            return;
        var timeNodes = project.Nodes.OfType<FenbeRo.ITimeNode>();
        if (timeNodes == null || !timeNodes.Any()) return;
        // check for double instances of MonthlyAxis, QuarterlyAxis, AnnualAxis
        foreach (int tAxis in Enum.GetValues(typeof(FenbeRo.TimeAxis)))
        {
            var timeNodesForThisNode = timeNodes.Where(x => (int)x.Axis == tAxis);
            if (timeNodesForThisNode.Count() > 1)
            {
                var timeNodesForThisNodeAsList = timeNodesForThisNode.ToList();
                for (int i1 = 1, loopTo = timeNodesForThisNodeAsList.Count() - 1; i1 <= loopTo; i1++)
                    project.Nodes.Remove(timeNodesForThisNodeAsList[i1]);
            }
        }
    }

    private static void tidyReportLines(Models.Project proj)
    {
        // ensure any report nodes are in the Reports list
        foreach (var node in proj.Nodes.OfType<FenbeRo.IReport>())
        {
            if (!proj.Reports.Contains(node))
                proj.Reports.Add(node);
        }

        // remove sum of above for report line items
        foreach (var tEqNode in proj.EquationNodes().Where(x => x.IsReportLineItem && x.ReportLines.Any()))
        {
            tEqNode.HACK_ForceDistinctReportLines();
        }

        try
        {
            var reportLinesToRemove = new List<FenbeRo.IReportLine>();
            foreach (var report in proj.Reports)
            {
                reportLinesToRemove.AddRange(report.ReportLines.Where(x => x.AssociatedSchematicNode != null && x.IsSumOfAbove && !string.IsNullOrEmpty(x.AssociatedSchematicNode.EquationOBXInternal)));
            }

            foreach (var reportLine in reportLinesToRemove)
            {
                reportLine.AssociatedSchematicNode.EquationOBXInternal = "";
            }
        }
        catch (Exception ex)
        {
        }
    }
}
