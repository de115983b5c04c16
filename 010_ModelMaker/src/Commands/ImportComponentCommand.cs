/*
 * Brings outside content into the current project: a project object becomes an imported module, a
 * report object is added as a new report, and a file name is imported as either a report or a
 * schematic module depending on what ReportImporter finds in the file. Each module import runs
 * inside an undo composite, records beforehand which formula nodes lack an ultimate parent group,
 * and afterwards reports any node newly left without one. Every imported module is registered with
 * the schematic report handler, optionally moved to the secondary time axis, and followed by a
 * refresh of dimensions, flag sections and selection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Exceptionless;
using Microsoft.VisualBasic;
using FenbeRo;
using UINext.Compatibility;

namespace ModelMaker.Commands;

public class ImportComponentCommand : CommandWPF
{
    public override string Name
    {
        get { return "ImportComponentCommand"; }
    }

    public override void Execute(object parameter)
    {
        var maybeProj = parameter as IProject;
        if(maybeProj != null)
        {
            executeInternal(maybeProj);
            return;
        }
        var maybeReport = parameter as IReport;
        if(maybeReport != null)
        {
            addReportToProject(maybeReport);
            return;
        }

        // Anything that is not a project or a report is treated as a file name; a non-string
        // becomes null, and ExecuteInternal then does nothing.
        ExecuteInternal(parameter as string);
    }

    private void addReportToProject(IReport asReport)
    {
        string asTitle = asReport.Title;
        // The title is changed only when the original is already taken in the project.
        string availableTitle = Project.FindUnusedReportName(asTitle, false);
        if(availableTitle != asTitle)
            asReport.Title = availableTitle;
        Project.Reports.Add(asReport);
        asReport.ForceParent(Project);
        // Header rows are skipped; only rows that are not IReportHeader get a parent and a
        // schematic link.
        foreach(IReportLine nonHeaderRow in asReport.ReportLines.Where(x => x as IReportHeader == null))
        {
            nonHeaderRow.ParentReport = asReport;
            string nameNoNegatives = ReportBase.GetUnnegatedName(nonHeaderRow.LastNameUsed);
            // The sign flag is captured before linking and written back afterwards, so the row
            // keeps the flag it arrived with whatever the linking call does to it.
            var flipSign = nonHeaderRow.SwitchSignForReport;

            //don't link it to anything because it just shows TryFindEquationNode error
            nonHeaderRow.AssociatedSchematicNode = null;

            {
                ModuleMaker.CreateOrLinkReportLineToSchematic(nonHeaderRow, nameNoNegatives, Project);
            }
            nonHeaderRow.SwitchSignForReport = flipSign;
        }
    }

    private void executeInternal(IProject module)
    {
        if(module != null)
        {
            FeatureAndEventReporter.FeatureUsed("Import a component");
            try
            {
                UndoManager.Instance.PushComposite("ImportComponent");
                // This snapshot must be taken before the import so that checkNothingNewMissing
                // reports only nodes the import itself left without an ultimate parent.
                List<IEquationNode> nodesMissingParent = Project.EquationNodes().Where(x => x.UltimateParentGroup == null).ToList();
                importSchematicModule(Project, module);
                checkNothingNewMissing(Project, nodesMissingParent);

                Project.UpdateNodeColours();
            }
            catch(Exception ex)
            {
                Telemetry.ReportException(ex, null, true);
                Messaging.ShowAlert("There was an unexpected problem importing that component. Your installation of ModelStudio may be damaged. We recommend uninstalling ModelStudio and then downloading the latest version from www.modelstudio.example/download-page/", MsgBoxStyle.Critical);
            }
            finally
            {
                // The finally block closes the composite even when the import throws, keeping Push
                // and Pop balanced.
                UndoManager.Instance.PopComposite(false);
            }
        }
        return;
    }

    private void ExecuteInternal(string importFileName)
    {
        if(!string.IsNullOrEmpty(importFileName))
        {
            FeatureAndEventReporter.FeatureUsed("Import a component");

            //if the file selected was a report then import the report
            if(ReportImporter.IsReportModule(importFileName))
            {
                try
                {
                    UndoManager.Instance.PushComposite("ImportReport");
                    importReport(importFileName);
                    Project.UpdateNodeColours();
                }
                catch(Exception ex)
                {
                    Telemetry.ReportException(ex, null, true);
                }
                finally
                {
                    UndoManager.Instance.PopComposite(false);
                }

                return;
            }

            try
            {
                UndoManager.Instance.PushComposite("ImportComponent");
                //ulimate parents might not all be set yet after this import, but this is the quickest way to fix up the nodecolours/add any custom id (count is fast) and missing ults might show the count of what will automatically just be fixed.
                List<IEquationNode> nodesMissingParent = Project.EquationNodes().Where(x => x.UltimateParentGroup == null).ToList();
                importSchematicModule(importFileName, Project);
                checkNothingNewMissing(Project, nodesMissingParent);
                Project.UpdateNodeColours();
            }
            catch(Exception ex)
            {
                Telemetry.ReportException(ex, null, true);
                Messaging.ShowAlert("There was an unexpected problem importing " + importFileName + ". Your installation of ModelStudio may be damaged. If the problem persists, we recommend uninstalling ModelStudio and then downloading the latest version from www.modelstudio.example/download-page/", MsgBoxStyle.Critical);
            }
            finally
            {
                UndoManager.Instance.PopComposite(false);
            }
        }
    }

    /// <summary>
    /// Reports only nodes that lack an ultimate parent now but did not before. Example: before the
    /// import {A}, after it {A, B}; only B is submitted as an issue.
    /// </summary>
    private static void checkNothingNewMissing(IProject project, List<IEquationNode> missingUlt)
    {
        List<IEquationNode> missing2 = project.EquationNodes().Where(x => x.UltimateParentGroup == null).ToList();
        if(missingUlt.Any() || missing2.Any())
        {
            foreach(var item in missing2)
            {
                if(!missingUlt.Contains(item))
                {
                    Telemetry.SubmitIssue($"{item.Name} now has no ultimate parent, after importing", item);
                }
            }
        }
    }

    /// <summary>
    /// The imported report returned here is not used by the caller.
    /// </summary>
    private IReport importReport(string Name)
    {
        ReportImporter importer = new ReportImporter();
        return importer.Import(Project.Reports, Project, Name, SchematicReportHandler);
    }

    private void importSchematicModule(string Name, IProject mainDiagram)
    {
        // A null import result means nothing was imported; the user is told and no module
        // processing happens.
        IGroupNode importedModule = SchematicReportHandler.DoImport(Name);
        if(importedModule == null)
        {
            Messaging.ShowAlert(Name + " was not imported.", MsgBoxStyle.Exclamation);
            return;
        }
        processImportedModule(importedModule, importedOnSecondary(mainDiagram, importedModule));
    }

    private void importSchematicModule(IProject mainDiagram, IProject proj)
    {
        IGroupNode importedModule = SchematicReportHandler.DoImport(proj, "New module");

        if(importedModule == null)
        {
            Messaging.ShowAlert("The component was not imported.", MsgBoxStyle.Exclamation);
            return;
        }
        processImportedModule(importedModule, importedOnSecondary(mainDiagram, importedModule));
    }

    /// <summary>
    /// All four conditions must hold: alerts are not suppressed, the project has a secondary time
    /// node, and the imported module is a time sheet already set to the secondary axis.
    /// </summary>
    private static bool importedOnSecondary(IProject mainDiagram, IGroupNode importedMod)
    {
        return !UIGlobals.SuppressAlerts && mainDiagram.TimeNode(TimeAxis.Secondary) != null &&
               importedMod.SheetXAxis == SheetXAxisType.Time && importedMod.TimeAxis == TimeAxis.Secondary;
    }

    private void processImportedModule(IGroupNode importedModule, bool putOnSecondaryTimeline)
    {
        // The module is registered with the handler before its time axis is set and before the
        // project-wide refreshes run.
        SchematicReportHandler.AddImportedModule(importedModule);

        if(putOnSecondaryTimeline)
            importedModule.TimeAxis = TimeAxis.Secondary;

        Project.RefreshDimensionsList(false);
        Project.Selection.DeselectAllItems(false);
        // Selection is cleared before and after moving flag sections to the time sheet, with
        // different arguments to DeselectAllItems.
        Project.MoveAllFlagSectionsToTimeSheet();
        Project.Selection.DeselectAllItems(true);
    }
}
