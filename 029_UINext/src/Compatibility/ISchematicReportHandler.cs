using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using FenbeRo;

namespace UINext.Compatibility
{
    public interface ISchematicReportHandler
    {
        /// <summary>
        /// The handler receives the surviving node by reference, so it may substitute the node that
        /// remains after the merge.
        /// </summary>
        event MergeAlertEventHandler MergeAlert;
        /// <summary>
        /// Should surface when we tried to select something that isn't visible.
        /// </summary>
        void ShowAllNodes();

        /// <summary>
        /// Settable, so callers can move the centre without changing the selection; the centred
        /// node need not be the selected one.
        /// </summary>
        IEquationNode CentredNode { get; set; }

        /// <summary>
        /// Null-returning is not stated here; callers should check before use when no equation edit
        /// is in progress.
        /// </summary>
        IEquationNode NodeWhereEquationBeingEdited { get; }

        IEquationNode SelectedEquationNode { get; }

        void OnSelectedEquationNodeUpdated();

        event SchematicSelectionChangedEventHandler SchematicSelectionChanged;

        event UserAlertEventHandler UserAlert;

        /// <summary>
        /// Controls whether the schematic is showing items in <see cref="SchematicMode.KanBanMode"/> 
        /// or <see cref="SchematicMode.FocusOneItem"/> mode.
        /// </summary>
        SchematicMode State { get; }

        /// <summary>
        /// Controls whether links between nodes are drawn on the schematic.
        /// </summary>
        bool ShowLinks { get; set; }

        IGroupNode AddFlag(IFactorDescription flagToAdd);
        IGroupNode AddGroup();

        IGroupNode AddGroup(IGroupNode parentGroup);

        /// <summary>
        /// indexToAdd places the new group at a position among the parent's children rather than at
        /// the end.
        /// </summary>
        IGroupNode AddGroup(IGroupNode parentGroup, int indexToAdd);

        void AddImportedModule(IGroupNode importedMod);

        IEquationNode AddVariable();

        IEquationNode AddVariable(INode targetNode);

        IReportLine AddReportLine(bool addBalance, bool enterInPlaceEdit,
                                  IEquationNode schematicNode, IReport reportToAddTo);

        /// <summary>
        /// aboveSelected chooses whether the new line goes before or after the selected report
        /// line.
        /// </summary>
        IReportLine AddReportLine(bool addBalance, bool enterInPlaceEdit,
                                  IEquationNode schematicNode, IReport reportToAddTo, bool aboveSelected);

        IReportLine AddReportLine(string name, bool addBalance, bool enterInPlaceEdit,
                                  IReport reportToAddTo, bool aboveSelected);

        IReportLine AddReportNodeButtonClicked(IReport report);

        IReportLine AddReportNodeFromEquationNode(IReport report, IEquationNode equationNode);

        IReportLine AddReportHeaderButtonClicked(IReport report);

        IReportLine AddReportSubHeaderButtonClicked(IReport report);

        IReportLine AddReportStockButtonClicked(IReport report);

        IStockNode AddStock();

        void AddSubscript(MMDimension dimension, IEquationNode equationNode);

        /// <summary>
        /// Nullable result, so callers must treat three outcomes: true, false and no decision.
        /// </summary>
        bool? ApplyFlagSelectedNode(string nameOfFlagToAdd, IEquationNode selectedNode=null);

        void BringIntoView(INode node, bool unfoldGroups);

        /// <summary>
        /// Imports a group into this schematic.
        /// </summary>
        /// <param name="Name">The name of the module being imported.</param>
        /// <returns>The imported <see cref="IGroupNode"/>, or null if the user cancel the import.</returns>
        IGroupNode DoImport(string Name);

        /// <summary>
        /// Overload that imports from an already loaded project instead of resolving the module by
        /// name.
        /// </summary>
        IGroupNode DoImport(IProject module, string moduleName);

        /// <summary>
        /// Enter In Place Edit Mode on the <see cref="IEquationNode"/> passed as a parameter.
        /// </summary>
        void EnterInPlaceEdit(IEquationNode newNode);

        void EnterInPlaceEdit(IReportLine newNode);

        void EnterInPlaceEdit(IGroupNode newNode);

        /// <summary>
        /// Returns whether the Enter key was consumed by the current edit, so the caller knows not
        /// to handle it again.
        /// </summary>
        bool EnterPressedHandled(string NewEquation);

        /// <summary>
        /// Call at the beginning of the process of changing an equation.
        /// Ensures that the current process can allow the equation to be changed.
        /// </summary>
        bool TryBeginEditEquation();

        /// <summary>
        /// Call this and also <see cref="TryBeginEditEquation"/> to clean up.
        /// </summary>
        void EndEditEquation();

        /// <summary>
        /// Looks up the variable that holds the given start date.
        /// </summary>
        IEquationNode GetStartDateVar(DateTime startDate);

        void MergeNodes(List<IEquationNode> nodesToMerge);

        void SelectAllVisible();

        /// <summary>
        /// Returns the top level group that is selected.
        /// </summary>
        /// <param name="excludeBuiltIn">If true, the "Built In" group can't
        /// be returned.</param>
        IGroupNode SelectedTLG(bool excludeBuiltIn);

        void SetTimeAxisForSelectedGroup(IGroupNode pGroup, TimeAxis pAxis);

        /// <summary>
        /// Splits selected nodes so they can have different equations run. Does not merge anything together.
        /// </summary>
        IEquationNode SplitNodes();

        /// <summary>
        /// Splits the given node rather than the current selection.
        /// </summary>
        IEquationNode SplitNodes(IEquationNode nodeToSplit);

        void UpdateDimensionsAllVariables(MMDimension addedDim);

        void UpdateUnitsOfSelected(IUnit newUnit);

        /// <summary>
        /// The second flag switches an optional feature for the project being set.
        /// </summary>
        void SetProject(IProject project, bool  amyEnabled);

        void RefreshFocusMode();

        /// <summary>
        /// Overload naming the first node that changed, so updates can start from it.
        /// </summary>
        void OnSelectedEquationNodeUpdated(IEquationNode firstToChange);
    }
}
