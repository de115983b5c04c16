using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using FenbeRo;

namespace ModelMaker.Commands;

/// <summary>
/// Turns items into balances (corkscrews). The parameter is the node or nodes to change (by
/// default the selection); the balances made are in Balances afterwards. With a model open in
/// the main screen this is the screen's conversion; without one (a model being built or
/// checked in the background) the items' own project does the same steps.
/// </summary>
public class ChangeToBalanceCommand : CommandWPF
{
    public IList<IStockNode> Balances { get; private set; } = new List<IStockNode>();

    private static List<INode> nodesFrom(object parameter, IProject project)
    {
        switch (parameter)
        {
            case INode node: return new List<INode> { node };
            case IEnumerable<INode> nodes: return nodes.ToList();
        }
        return project?.Selection?.ToList() ?? new List<INode>();
    }

    public override void Execute(object parameter)
    {
        var screen = MainScreen.Instance;
        var first = nodesFrom(parameter, screen?.Project).OfType<IEquationNode>().FirstOrDefault();
        var project = first?.Parent ?? screen?.Project;
        var nodes = nodesFrom(parameter, project);
        if (screen != null && ReferenceEquals(screen.Project, project))
        {
            Balances = screen.CmdChangeToBalance(nodes) ?? new List<IStockNode>();
            return;
        }
        Balances = changeInProject(project, nodes.OfType<IEquationNode>().Where(n => n.Deletable && !(n.IsBalance || n.IsOpeningBalance || n.IsBalanceButNotCorkscrew)).ToList());
    }

    private static IList<IStockNode> changeInProject(IProject project, List<IEquationNode> nodes)
    {
        var result = new List<IStockNode>();
        if (project == null || !nodes.Any()) { return result; }
        UndoManager.Instance.PushComposite("ChangeToBalance");
        try
        {
            foreach (var node in nodes)
            {
                string name = node.Name;
                var group = node.Group;
                string formula = node.EquationOBXInternal;
                var balance = project.AddNewBalance(node);
                project.RemoveNode(node, true, false);
                balance.Name = name;
                balance.Units = node.Units;
                foreach (var line in node.ReportLines.ToList())
                {
                    line.AssociatedSchematicNode = balance;
                }
                node.ReportLines.Clear();
                if (!string.IsNullOrEmpty(formula)
                    && Messaging.ShowAlertAllowAlwaysNever(UserMessageType.SwitchingToBalanceButThereIsAFormula, new[] { name, formula }, project) == Microsoft.VisualBasic.MsgBoxResult.Yes)
                {
                    balance.EquationOBXInternal = formula;
                }
                if (group != null)
                {
                    balance.MoveToGroup(group, true);
                }
                result.Add(balance);
            }
        }
        finally
        {
            UndoManager.Instance.PopComposite();
        }
        return result;
    }
}

/// <summary>
/// Adds actuals to the model: the last actuals date (the parameter), the actuals flags, and
/// with AutoAddActuals an actuals input for each item that needs one.
/// </summary>
public class AddActualsCommand : CommandWPF
{
    public bool AutoAddActuals { get; set; } = true;

    public override bool CanExecute(object parameter)
    {
        return Project != null && parameter is DateTime;
    }

    public override void Execute(object parameter)
    {
        if (!(parameter is DateTime lastActualsDate)) { throw new ArgumentException("The last actuals date is needed.", nameof(parameter)); }
        var project = Project;
        if (project == null) { return; }
        FeatureAndEventReporter.FeatureUsed("Add actuals");
        var helper = new ActualsHelper(project) { AutoAddActuals = AutoAddActuals };
        UndoManager.Instance.PushComposite("Add actuals");
        try
        {
            helper.AddActuals(project.InputsGroup, project.FactorsGroup, AutoAddActuals);
            if (helper.LastActualsDate != null)
            {
                helper.LastActualsDate.EquationOBXInternal = ((int)lastActualsDate.ToOADate()).ToString();
            }
        }
        finally
        {
            UndoManager.Instance.PopComposite();
        }
    }
}

/// <summary>
/// Gives every item without units the units that follow from the model (the parameter is the
/// model's time unit).
/// </summary>
public class AutoUnitsCommand : CommandWPF
{
    public override bool CanExecute(object parameter)
    {
        return Project != null && parameter is IUnit;
    }

    public override void Execute(object parameter)
    {
        FeatureAndEventReporter.FeatureUsed("Auto units");
        DiagramValidator.AutoUnits(Project, (IUnit)parameter);
    }
}

/// <summary>Pastes the copied items into the model.</summary>
public class PasteCommand : CommandWPF
{
    public override bool CanExecute(object parameter) => MainScreen != null;

    public override void Execute(object parameter)
    {
        MainScreen.PasteSelection();
    }
}

/// <summary>Builds the spreadsheet preview of the model.</summary>
public class PreviewCommand : CommandWPF
{
    public override bool CanExecute(object parameter) => MainScreen != null;

    public override void Execute(object parameter)
    {
        FeatureAndEventReporter.FeatureUsed("Preview");
        MainScreen.CreatePreviewModel();
    }
}

/// <summary>
/// Shows every item on the diagram (leaves any focus on one item); the parameter may be the
/// diagram's handler.
/// </summary>
public class ShowAllNodesCommand : CommandWPF
{
    public override void Execute(object parameter)
    {
        var handler = parameter as UINext.Compatibility.ISchematicReportHandler ?? SchematicReportHandler;
        handler?.ShowAllNodes();
    }
}

/// <summary>
/// Finds the next item matching the find window's text; the find window is kept while it is
/// open.
/// </summary>
public class FindNextCommand : CommandWPF
{
    /// <summary>The open find-and-replace window, if any.</summary>
    public static UINext.IWindow FindWindow { get; set; }

    public override void Execute(object parameter)
    {
        if (FindWindow == null)
        {
            FindWindow = new FindAndReplace();
            FindWindow.Show();
            return;
        }
        var viewModel = ((UINext.IView)FindWindow).DataContext as UINext.ViewModels.FindAndReplaceViewModel;
        if (viewModel?.FindNextCommand?.CanExecute(parameter) == true)
        {
            viewModel.FindNextCommand.Execute(parameter);
        }
    }
}
