/*
 * Applies a project default unit to a batch of formula nodes as one undoable step. Execute accepts
 * either a sequence of general nodes, narrowed to formula nodes, or a sequence of formula nodes.
 * CanExecute accepts the same shapes and enables the command when the sequence is empty or when
 * its first parented node's parent has a default unit. Nodes with no units get the default unit;
 * nodes whose units report ContainsSMU have ReplaceSMU applied with the default's external
 * representation; other units are left untouched.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace ModelMaker.Commands;

public class DefaultUnitsCommand : CommandWPF
{
    readonly Dictionary<IEquationNode, IUnit> nodesWithUpdatedUnits = new();

    public override string Name
    {
        get { return nameof(DefaultUnitsCommand); }
    }

    public override void Execute(object parameter)
    {
        try
        {
            // A null parameter throws here, but the catch below reports it, so callers see no
            // exception.
            if(parameter == null)
                throw new ArgumentNullException(nameof(parameter));

            IEnumerable<IEquationNode> unitsToReplace;
            // A general node sequence is tried first and narrowed with OfType, so nodes that are
            // not formula nodes are dropped without complaint.
            var parameterAsListOfINodes = parameter as IEnumerable<INode>;
            if(parameterAsListOfINodes != null)
                unitsToReplace = parameterAsListOfINodes.OfType<IEquationNode>();
            else
                unitsToReplace = parameter as IEnumerable<IEquationNode>;

            if(unitsToReplace == null)
                throw new ArgumentException("That isn't a list of formulas to apply units to");

            if(unitsToReplace.Any())
            {
                FeatureAndEventReporter.FeatureUsed("Apply default units");
                // The default unit is taken from the parent of the first node that has one and
                // applied to every node, including nodes under other parents.
                var defaultUnit = unitsToReplace.First(x => x.Parent != null).Parent.DefaultUnit;
                // CanExecute checks this same first parented node, so when the command is enabled
                // defaultUnit is not null here.
                var defaultUnitExtRep = defaultUnit.ExternalRepresentation;

                // Every unit change in the loop sits inside this composite, so a single undo
                // restores all the nodes at once.
                UndoManager.Instance.PushComposite("DefaultUnits");

                foreach(var node in unitsToReplace)
                {
                    // Null units and units with an empty text are both treated as having no unit
                    // and take the default outright.
                    if(node.Units == null || string.IsNullOrEmpty(node.Units.ExternalRepresentation))
                    {
                        node.Units = defaultUnit;
                    }
                    else if(node.Units.ContainsSMU && defaultUnitExtRep != null)
                    {
                        node.Units.ReplaceSMU(defaultUnitExtRep);
                    }
                }

                UndoManager.Instance.PopComposite(false);
            }
        }
        catch(Exception exception)
        {
            Telemetry.ReportException(exception, null, true);
        }
    }

    public override bool CanExecute(object parameter)
    {
        if(parameter == null)
            return false;

        var seenAsListOfEquations = parameter as IEnumerable<IEquationNode>;
        if(seenAsListOfEquations == null)
        {
            var seenAsEnumerableOfINodes = parameter as IEnumerable<INode>;
            if(seenAsEnumerableOfINodes != null)
                seenAsListOfEquations = seenAsEnumerableOfINodes.OfType<IEquationNode>();
            else
                return false;
        }

        if(seenAsListOfEquations.Any())
        {
            var withParent = seenAsListOfEquations.Where(x => x.Parent != null);
            return withParent.Any() && withParent.First().Parent.DefaultUnit != null;
        }

        // An empty sequence still enables the command; Execute then changes nothing because of its
        // Any check.
        return true;
    }
}
