using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using FenbeRo;
using Newtonsoft.Json;
using UINext.Compatibility;

namespace ModelMaker.Commands;

/// <summary>
/// Saves a report (the parameter) as a report component (.obr) in the component library: its
/// lines keep only the names of their items, so it can be imported into another model.
/// </summary>
public class ReportExporter : CommandWPF
{
    public const string Extension = ".obr";

    internal static readonly JsonSerializerSettings Settings = new JsonSerializerSettings
    {
        MaxDepth = null,
        TypeNameHandling = TypeNameHandling.Auto,
        NullValueHandling = NullValueHandling.Ignore,
        // Each line names its report (ParentReport): written as a reference, read back by Report.FromJson.
        PreserveReferencesHandling = PreserveReferencesHandling.Objects
    };

    public override bool CanExecute(object parameter) => parameter is IReport;

    public override void Execute(object parameter)
    {
        if (!(parameter is IReport report)) { throw new ArgumentException("A report is needed.", nameof(parameter)); }
        string folder = string.IsNullOrEmpty(ModelMakerOptions.LibraryLocation) ? Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) : ModelMakerOptions.LibraryLocation;
        string path = Path.Combine(folder, report.Title + Extension);
        if (!UIGlobals.SuppressAlerts)
        {
            using (var dialog = new System.Windows.Forms.SaveFileDialog { InitialDirectory = folder, FileName = report.Title + Extension, Filter = "Report components (*.obr)|*.obr" })
            {
                if (dialog.ShowDialog() != System.Windows.Forms.DialogResult.OK) { return; }
                path = dialog.FileName;
            }
        }
        FeatureAndEventReporter.FeatureUsed("Export a report");
        File.WriteAllText(path, ToJson(report));
    }

    /// <summary>The report as saved: a copy whose lines hold their items' names instead of the items.</summary>
    public static string ToJson(IReport report)
    {
        UndoManager.Instance.PushActiveState(false);
        try
        {
            var copy = new Report(report, false);
            copy.BreakLinksToSchematic();
            return JsonConvert.SerializeObject(copy, Settings);
        }
        finally
        {
            UndoManager.Instance.PopActiveState();
        }
    }
}

/// <summary>
/// Reads a report component (.obr) into a model: each line is linked to the model's item of
/// its name, or to a new placeholder item of that name.
/// </summary>
public class ReportImporter
{
    public static bool IsReportModule(string fileName)
    {
        return string.Equals(Path.GetExtension(fileName ?? ""), ReportExporter.Extension, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>The imported report (added to reports), or null when the file is not a report.</summary>
    public IReport Import(ObservableCollection<IReport> reports, IProject project, string fileName, ISchematicReportHandler handler)
    {
        if (project == null) { throw new ArgumentNullException(nameof(project)); }
        var report = Report.FromJson(fileName);
        if (report == null)
        {
            Messaging.ShowAlert("Could not read the report in " + fileName + ".");
            return null;
        }
        report.ForceParent(project);
        report.Title = project.FindUnusedReportName(string.IsNullOrEmpty(report.Title) ? Path.GetFileNameWithoutExtension(fileName) : report.Title, false);
        foreach (var line in report.ReportLines.Where(l => l != null).ToList())
        {
            line.ParentReport = report;
            if (line is IReportHeader) { continue; }
            string name = string.IsNullOrEmpty(line.LastNameUsed) ? line.Name : line.LastNameUsed;
            var node = project.FindEqnNodeByName(ReportBase.GetUnnegatedName(name), false);
            if (node == null)
            {
                node = handler != null ? handler.AddVariable() : project.AddNewVariable();
                node.Name = ReportBase.GetUnnegatedName(name);
            }
            line.AssociatedSchematicNode = node;
        }
        (reports ?? project.Reports).Add(report);
        return report;
    }
}

/// <summary>
/// Pastes rows copied from a spreadsheet into the active report: one line per row, for the
/// item named in the row's first filled cell. With the parameter true (the default), names the
/// model does not have become new items; with false they are left out.
/// </summary>
public class CmdReportPaster : CommandWPF
{
    public override bool CanExecute(object parameter) => MainScreen?.ActiveReportPage != null;

    public override void Execute(object parameter)
    {
        var report = MainScreen?.ActiveReportPage;
        if (report == null) { return; }
        bool createMissing = !(parameter is bool b) || b;
        string text = System.Windows.Forms.Clipboard.ContainsText() ? System.Windows.Forms.Clipboard.GetText() : "";
        var names = text.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries)
            .Select(row => row.Split('\t').Select(c => c.Trim()).FirstOrDefault(c => c.Length > 0))
            .Where(n => !string.IsNullOrEmpty(n)).ToList();
        if (!names.Any()) { return; }
        UndoManager.Instance.PushComposite("Paste into report");
        try
        {
            foreach (var name in names)
            {
                var node = Project.FindEqnNodeByName(ReportBase.GetUnnegatedName(name), false);
                if (node == null)
                {
                    if (!createMissing) { continue; }
                    node = Project.AddNewVariable();
                    node.Name = ReportBase.GetUnnegatedName(name);
                }
                var line = MainScreen.ReportAddItemFromEquationNode(report, node);
                if (line != null && ReportBase.IsNameNegated(name)) { line.SwitchSignForReport = true; }
            }
        }
        finally
        {
            UndoManager.Instance.PopComposite();
        }
    }
}
