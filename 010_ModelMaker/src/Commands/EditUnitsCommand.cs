/*
 * Sets the units of selected formula nodes from a choice handed over by the units window, wrapping
 * each batch of changes in an undo composite. Execute takes a UnitNode, turns its selected nodes,
 * or its current node when none are selected, into a list of formula nodes, and builds a
 * UnitsDropdownVM carrying the chosen unit text and flags. It then either gives each non-input
 * node its expected units or gives every node the typed unit. Before a percent unit lands on an
 * input or placeholder, the user is asked how a plain numeric value should be treated. Each
 * changed node's previous units are recorded in a dictionary that is recreated on every call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Exceptionless;
using Microsoft.VisualBasic;
using FenbeRo;
using UINext.ViewModels;

namespace ModelMaker.Commands;

public class EditUnitsCommand : CommandWPF
{
    /// <summary>
    /// Maps each node changed by the current Execute call to the units it had before;
    /// Dictionary.Add throws if the same node is recorded twice.
    /// </summary>
    Dictionary<IEquationNode, IUnit> _previouslySetUnits;

    /// <summary>
    /// True when ValidateUnitsNew returns any non-null result for the typed text.
    /// </summary>
    private bool UnitsOK(string typed)
    {
        return Unit.ValidateUnitsNew(typed) != null;
    }

    private static List<string> unitsInModel(IProject model)
    {
        List<string> namesInUse = model.UnitNamesInModel;
        // The default unit's text is appended only when it is not already present, so this step
        // never duplicates it.
        if(model.DefaultUnit != null && !namesInUse.Contains(model.DefaultUnit.ExternalRepresentation))
            namesInUse.Add(model.DefaultUnit.ExternalRepresentation);
        return namesInUse;
    }

    public override string Name
    {
        get { return nameof(EditUnitsCommand); }
    }

    /// <summary>
    /// Always enabled; Execute ignores any parameter that is not a UnitNode.
    /// </summary>
    public override bool CanExecute(object parameter)
    {
        return true;
    }

    private static void setUnitsToExpected(UnitsDropdownVM vm, IEnumerable<IEquationNode> eqNodes, Dictionary<IEquationNode, IUnit> previouslySetUnits)
    {
        UndoManager.Instance.PushComposite("EditUnits");
        // The ignore flag goes on every node, inputs included, while expected units below go only
        // to non-input nodes.
        if(vm.IgnoreUnitWarning)
        {
            foreach(var node in eqNodes)
                node.IgnoreUnitIssues = true;
        }
        if(vm.UseExpectedUnits)
        {
            foreach(var node in eqNodes.Where(x => !x.IsInput))
            {
                IUnit expectedUnits = node.ExpectedUnits(null);
                // A node with no expected units is neither changed nor recorded.
                if(expectedUnits != null)
                {
                    previouslySetUnits.Add(node, node.Units);
                    node.Units = expectedUnits;
                }
            }
        }
        UndoManager.Instance.PopComposite(false);
    }

    private static void setUnitsToChosen(UnitsDropdownVM vm, IEnumerable<IEquationNode> eqNodes, Dictionary<IEquationNode, IUnit> previouslySetUnits)
    {
        UndoManager.Instance.PushComposite("EditUnits");
        var newUnit = new Unit(vm.UnitText);
        foreach(var node in eqNodes)
        {
            // The previous units are recorded before the percent prompt, so a node whose
            // conversion is cancelled is still in the dictionary.
            previouslySetUnits.Add(node, node.Units);
            if(newUnit.IsPercent)
            {
                if(node.IsInput || node.IsPlaceholder)
                {
                    // Cancel stops the whole batch: earlier nodes keep the new unit, this node and
                    // later ones keep their old units, and the composite is closed before
                    // returning.
                    if(!askAboutConvertingToPercent(node))
                    {
                        UndoManager.Instance.PopComposite(false);
                        return;
                    }
                }
            }
            node.Units = newUnit;
        }
        UndoManager.Instance.PopComposite(false);
    }

    /// <summary>
    /// Single-node form of the chosen-unit path; the caller supplies the dictionary that receives
    /// the previous units.
    /// </summary>
    public void SetToChosenUnits(string unitText, IEquationNode node, Dictionary<IEquationNode, IUnit> previouslySetUnits)
    {
        UndoManager.Instance.PushComposite("EditUnits");
        var newUnit = new Unit(unitText);
        previouslySetUnits.Add(node, node.Units);
        if(newUnit.IsPercent)
        {
            if(node.IsInput || node.IsPlaceholder)
            {
                if(!askAboutConvertingToPercent(node))
                {
                    UndoManager.Instance.PopComposite(false);
                    return;
                }
            }
        }
        node.Units = newUnit;
        UndoManager.Instance.PopComposite(false);
    }

    /// <summary>
    /// Returns false only when the user picks Cancel. Empty values, values already ending in %, and
    /// text that does not parse as a number all proceed without asking.
    /// </summary>
    private static bool askAboutConvertingToPercent(IEquationNode tNode)
    {
        string val = tNode.EquationOBXInternal;
        if(string.IsNullOrEmpty(val))
            return true;
        if(val.EndsWith("%"))
            return true;

        double valAsDouble;
        if(double.TryParse(val, out valAsDouble))
        {
            // Example: a value of 0.05 gives a prompt offering 0.05% versus 5%; Yes rewrites the
            // text to 0.05%, while No leaves the text as 0.05 and returns true.
            switch(Messaging.ShowAlert($"{tNode.Name} is set to {val}. Do you want to convert it to {val}%? If you say no it will be converted to {valAsDouble * 100}%.", MsgBoxStyle.YesNoCancel))
            {
                case MsgBoxResult.Yes:
                    tNode.EquationOBXInternal = val + "%";
                    return true;
                case MsgBoxResult.No:
                    return true;
                case MsgBoxResult.Cancel:
                    return false;
                default:
                    // Any result other than Yes, No or Cancel throws.
                    throw new InvalidOperationException("invalid user choice");
            }
        }
        return true;
    }

    private static void divideValueBy100(IEquationNode tNode)
    {
        double valAsDouble;
        if(double.TryParse(tNode.EquationOBXInternal, out valAsDouble))
        {
            tNode.EquationOBXInternal = (valAsDouble / 100).ToString();
        }
    }

    public override void Execute(object parameter)
    {
        // A null parameter is reported to telemetry and ignored instead of being thrown.
        if(parameter == null)
        {
            Telemetry.ReportException(new ArgumentNullException(nameof(parameter)), null, true);
            return;
        }
        try
        {
            _previouslySetUnits = new Dictionary<IEquationNode, IUnit>();
            FeatureAndEventReporter.FeatureUsed("Edit units");
            // The units window's OK and "Use expected" (SaveUnitsCommand) hand over the chosen unit.
            if(parameter is UnitNode chosen)
            {
                // SelectedNodes takes precedence over CurrentNode; the object cast lets the
                // null-coalescing operator combine the two differently typed values.
                var nodes = getSelectedEquationNodes((object)chosen.SelectedNodes ?? chosen.CurrentNode).ToList();
                // IgnoreIssues is compared with true, so a null value counts as false.
                var vm = new UnitsDropdownVM(Project, nodes) { UnitText = chosen.SelectedUnit, IgnoreUnitWarning = chosen.IgnoreIssues == true, UseExpectedUnits = chosen.UseExpected };
                if(chosen.UseExpected)
                    setUnitsToExpected(vm, nodes, _previouslySetUnits);
                else
                    setUnitsToChosen(vm, nodes, _previouslySetUnits);
            }
        }
        catch(Exception ex)
        {
            Telemetry.ReportException(ex, null, true);
        }
    }

    /// <summary>
    /// Tries a formula-node sequence first, then a general node sequence narrowed to formula nodes,
    /// and wraps a single formula node in a one-item list. A parameter matching none of these
    /// yields null, and the ToList call in Execute then throws into its catch.
    /// </summary>
    static IEnumerable<IEquationNode>  getSelectedEquationNodes(object parameter)
    {
        var parameterAsListOfEquationNodes = parameter as IEnumerable<IEquationNode>;
        if(parameterAsListOfEquationNodes != null)
            return parameterAsListOfEquationNodes;
        var parameterAsListOfINodes = parameter as IEnumerable<INode>;
        if(parameterAsListOfINodes != null)
            parameterAsListOfEquationNodes = parameterAsListOfINodes.OfType<IEquationNode>();
        var parameterAsEquationNode = parameter as IEquationNode;
        if(parameterAsEquationNode != null)
            return new List<IEquationNode>() { parameterAsEquationNode };
        return parameterAsListOfEquationNodes;
    }
}
