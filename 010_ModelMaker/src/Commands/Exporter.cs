/*
 * Exports either the whole model or one selected user sheet or section as a component. Execute
 * converts its parameter to a description string and passes it through. The selection decides the
 * scope: an empty selection prompts to export everything, exactly one group that is not built in
 * is extended with its descendants, and anything else is refused with a message. The project is
 * validated next and saved only when no problem has RegularError severity; otherwise the problems
 * are stored on the project. The project, handler and options come from the constructor rather
 * than from the base class properties.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Exceptionless;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using FenbeRo;
using UINext.Compatibility;
using UINext.Helpers;

// ReSharper disable once CheckNamespace
namespace ModelMaker.Commands;

public class Exporter : CommandWPF
{
    private IProject projectToExport;

    private ISchematicReportHandler schemReportHandler { get; set; }

    private ModelMakerOptions userOptions { get; set; }

    private List<string> varsToIgnore { get; set; }

    private List<IProblem> MostRecentValidation { get; set; }

    public Exporter(IProject ProjectToExport, ISchematicReportHandler SchematicReportHandler, ModelMakerOptions options, List<string> varsWithConstantsToIgnore)
    {
        projectToExport = ProjectToExport;
        schemReportHandler = SchematicReportHandler;
        userOptions = options;
        varsToIgnore = varsWithConstantsToIgnore;
    }

    public override string Name
    {
        get { return "Exporter"; }
    }

    public override bool CanExecute(object parameter)
    {
        return true;
    }

    public override void Execute(object parameter)
    {
        try
        {
            FeatureAndEventReporter.FeatureUsed("Export entire model");
            exportSchematic(Conversions.ToString(parameter));
        }
        catch(Exception ex)
        {
            Telemetry.ReportException(ex, null, true);
        }
    }

    private void exportSchematic(string description)
    {
        ModuleMaker schematicLinker = new ModuleMaker();
        DiagramValidator validator = new DiagramValidator();
        IList<INode> selection = projectToExport.Selection;

        // True only when the selection was empty and the user confirmed exporting everything; it
        // is passed to SaveDiagramAs as the whole-model flag.
        bool clickedOn_EntireProject_WhenNothingWasSelected = false;

        IGroupNode maybe = null;
        if(selection == null || selection.Count == 0)
        {
            // Only Yes continues; No and Cancel both abandon the export.
            if(Messaging.ShowAlert("There is nothing selected. Do you want to export the whole model?", MsgBoxStyle.YesNoCancel | MsgBoxStyle.Information) ==
               MsgBoxResult.Yes)
            {
                clickedOn_EntireProject_WhenNothingWasSelected = true;
            }
            else
            {
                return;
            }
        }
        else if(selection.Count != 1 || selection.OfType<IGroupNode>().Count() != 1)
        {
            Messaging.ShowAlert("You must select a single sheet or section to export as a component.", MsgBoxStyle.Exclamation);
            return;
        }
        else
        {
            maybe = selection.OfType<IGroupNode>().First();
            if(maybe.IsBuiltIn)
            {
                Messaging.ShowAlert("You cannot export a built-in sheet (such as inputs or unallocated) as a component.", MsgBoxStyle.Exclamation);
                return;
            }

            // The project's selection is extended with every descendant of the chosen group before
            // validation and saving.
            selection.AddRange(maybe.GetDescendants());
        }

        MostRecentValidation = new List<IProblem>();

        List<IProblem> validationErrors = validator.ValidateDiagram(projectToExport, schemReportHandler, userOptions, userOptions.CalcSheetLayout == LayoutOption.OneSheet, false, false, false, true, false, false);
        MostRecentValidation = validationErrors;

        // Problems of severities other than RegularError do not block the export; a null result
        // also counts as valid.
        if(validationErrors == null || !validationErrors.Any(p => p.Severity == Severity.RegularError))
        {
            // output the schematic
            List<string> saveDiagramAs = schematicLinker.SaveDiagramAs(projectToExport, schemReportHandler, clickedOn_EntireProject_WhenNothingWasSelected, description);
            // A non-null result means the save failed, and its first entry is shown to the user.
            if(saveDiagramAs != null)
            {
                Messaging.ShowAlert("The export failed. " + saveDiagramAs.First());
            }
        }
        else
        {
            Messaging.ShowAlert("The model cannot be exported because it is not valid.");
            // The failed validation's problems are stored on the project so they can be displayed.
            projectToExport.ProblemsFound = validationErrors;
        }

        // This reselection runs only in the single-group case, whether or not the save succeeded.
        if(!clickedOn_EntireProject_WhenNothingWasSelected)
        {
            // ugh. I wish it had a way to get selection without having it hilighted in the diagram. This hack makes the diagram unhighlight.
            if(maybe != null)
            {
                selection.Clear();
                ((Node)maybe).Selected = true;
            }
        }
    }
}
