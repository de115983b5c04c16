/*
 * Toggles whether the first selected formula node is a constant or a series input. CanExecute and
 * Execute both find that node from the parameter, falling back to the project selection, and act
 * only on inputs or placeholders that are not the built-in time node. Going from a series with
 * several values to a constant asks for confirmation first, because the prompt warns that those
 * values will be deleted.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Exceptionless;
using Microsoft.VisualBasic;
using FenbeRo;

// ReSharper disable once CheckNamespace
namespace ModelMaker.Commands;

public class FlipConstantFlagCommand : CommandWPF
{
    public override string Name
    {
        get { return "FlipConstantFlagCommand"; }
    }

    private IEquationNode TryGetEquationNode(object parameter)
    {
        // Any parameter that is not a node sequence, null included, falls back to the project's
        // current selection.
        var things = parameter as IEnumerable<INode> ??
                     MainScreen.Project.Selection;

        // Only the first formula node is used; any other selected nodes are ignored.
        return things == null ? null : things.OfType<IEquationNode>().FirstOrDefault();
    }

    private bool CanFlip(IEquationNode node)
    {
        if(!(node.IsInput || node.IsPlaceholder))
            return false;

        // We don't want to flip from a series back to a constant for TIME.
        if(node.IsBuiltInTimeNode)
            return false;

        return true;
    }

    public override bool CanExecute(object parameter)
    {
        var node = TryGetEquationNode(parameter);

        return node != null && CanFlip(node);
    }

    public override void Execute(object parameter)
    {
        try
        {
            FeatureAndEventReporter.FeatureUsed(GetType().ToString());

            var node = TryGetEquationNode(parameter);

            if(node == null)
                return;

            // Execute repeats the CanFlip rules because it can be invoked without CanExecute being
            // consulted first.
            if(!(node.IsInput || node.IsPlaceholder))
                return;

            if(node.IsBuiltInTimeNode)
                return;

            // The prompt appears only when going from a series with multiple values to a constant;
            // going from constant to series never asks.
            if(!node.IsConstant && node.HasMultipleInputValues())
            {
                // Any answer other than Yes leaves the flag unchanged.
                if(Messaging.ShowAlert($"{node.Name} already has series input values. Changing it to a constant will delete these. Are you sure you want to continue?", MsgBoxStyle.YesNo) != MsgBoxResult.Yes)
                {
                    return;
                }
            }

            node.IsConstant = !node.IsConstant;
        }
        catch(Exception ex)
        {
            Telemetry.ReportException(ex, null, true);
        }
    }
}
