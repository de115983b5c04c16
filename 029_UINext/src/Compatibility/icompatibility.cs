using System.Collections.Generic;
using System.Windows.Forms;
using FenbeRo;

namespace UINext.Compatibility
{
    #region delegate definitions

    /// <summary>
    /// Handler for <see cref="Schematic.MergeAlert"/> event.
    /// </summary>
    /// <param name="mergeTargets">The nodes that could be merged into
    /// <paramref name="nodeToMerge"/>. Only one node will be merged
    /// into this node.</param>
    /// <param name="nodeToMerge">The node that will remain if the user
    /// agrees to the merge.</param>
    public delegate void MergeAlertEventHandler(IEnumerable<IEquationNode> mergeTargets, 
                                                ref IEquationNode nodeToMerge);

    /// <summary>
    /// Handler for <see cref="Schematic.ReportSelectionChanged"/>.
    /// </summary>
    /// <param name="SelectedLine">The newly selected <see cref="IReportLine"/>.</param>
    public delegate void ReportSelectionChangedEventHandler(IReportLine SelectedLine);


    /// <summary>
    /// Handler for <see cref="Schematic.SelectionChanged"/> event.
    /// </summary>
    /// <param name="SelectedNode">The <see cref="IEquationNode"/> that is actually selected.
    /// Note that <see cref="CentredNode"/> may not be selected even if it is centred.</param>
    /// <param name="CentredNode">The <see cref="IEquationNode"/> that is centred.</param>
    /// <param name="selection">The selected nodes.</param>
    /// <param name="clearReportSelection">Whether or not the report selection line should be cleared.
    /// In all cases, it should be cleared unless the user recently clicked in the report</param>
    public delegate void SchematicSelectionChangedEventHandler(IEquationNode SelectedNode,
                                                               IEquationNode CentredNode,
                                                               IList<INode> selection,
                                                               bool clearReportSelection);

    /// <summary>
    /// Handler for <see cref="Schematic.StateChanged" /> event.
    /// </summary>
    /// <param name="NewState">Thew new <see cref="SchematicMode"/> of the <see cref="Schematic"/>.</param>
    public delegate void StateChangedEventHandler(SchematicMode? NewState);


    /// <summary>
    /// Handler for <see cref="AlertEventArgs.RequestUserAlert"/>.
    /// </summary>
    /// <param name="Message">The message to show the user.</param>
    /// <param name="Severity">The icon indicating the severity of the alert.</param>
    /// <param name="buttons">The buttons that the user will be allowed to press in response</param>
    /// <param name="userChoice">The <see cref="DialogResult"/> of the user's response.</param>
    public delegate void UserAlertEventHandler(string Message, MessageBoxIcon Severity,
                                               MessageBoxButtons buttons,
                                               out Microsoft.VisualBasic.MsgBoxResult userChoice);

    /// <summary>
    /// Unlike UserAlertEventHandler, the choice is passed by value, so a handler cannot report a
    /// response back through this parameter.
    /// </summary>
    public delegate void UserInfoEventHandler(string Message, object userChoice);

    #endregion

    
}
