/*
 * Sets up actuals for a model: it creates a constant "Last actuals date" input and a "First
 * forecast date" node equal to it plus one, loads period flag nodes from the library into a flags
 * group, and gives each qualifying report line's node an actuals partner in an "Actuals" group.
 * For equation nodes the original equation is wrapped as IF(flag=1, actuals, original). AddActuals
 * must run before the AddActualsAndLinks overloads, because it assigns ActualsGroup and
 * ActualsFlagNode, which node creation relies on. CheckActualsNodesOK can recover the date and
 * flag nodes by standard name. Each path ends by revalidating the changed equations and marking
 * the diagram dirty.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModelMaker
{
    public class ActualsHelper : FenbeRo.IActualsHelper
    {
        /// <summary>
        /// Set to true by the constructor.
        /// </summary>
        public bool AutoAddActuals { get; set; }

        /// <summary>
        /// Returns the node the caller should store: a null actNode is replaced by a name lookup in
        /// the diagram, which shows an alert and yields null if nothing matches. A node that
        /// belongs to another parent is taken over by this diagram.
        /// </summary>
        private static FenbeRo.IEquationNode checkExistsAndOnDiagram(FenbeRo.IEquationNode actNode, FenbeRo.IProject diagram, string commonName)
        {
            if (null == actNode)
            {
                FenbeRo.IEquationNode potentialActNode = diagram.FindEqnNodeByName(commonName, false);
                if (null == potentialActNode)
                {
                    Messaging.ShowAlert("Since the model has actuals, there should be an item called '" + commonName + "', but it could not be found. Please add it to the model.");
                    return null;
                }
                return potentialActNode;
            }
            else
            {
                if (actNode.Parent != diagram)
                {
                    // After reparenting, the node is placed in the diagram's unallocated group so
                    // that it sits inside this diagram's group tree.
                    actNode.Parent = diagram;
                    actNode.MoveToGroup(diagram.UnallocatedGroup);
                }
                return actNode;
            }
        }

        public FenbeRo.IProject Diagram { get; set; }
        public FenbeRo.IGroupNode ActualsGroup { get; set; }
        /// <summary>
        /// Assigned by addActualsFlags or CheckActualsNodesOK. AddActualsForOneEquationNode alerts
        /// and stops while it is null.
        /// </summary>
        public FenbeRo.IEquationNode ActualsFlagNode { get; set; }
        public FenbeRo.IEquationNode LastActualsFlagNode { get; set; }
        /// <summary>
        /// Created by addInputReturnFirstForecastDate and referenced by the First forecast date
        /// equation and by the library flags.
        /// </summary>
        public FenbeRo.IEquationNode LastActualsDate { get; set; }

        /// <summary>
        /// The filter is lazy, so each enumeration reflects the nodes' current HasActuals values.
        /// </summary>
        public IEnumerable<FenbeRo.IEquationNode> NodesWhichAlreadyHaveActuals()
        {
            return Diagram.Nodes.OfType<FenbeRo.IEquationNode>().Where(x => x.HasActuals);
        }

        /// <summary>
        /// Resolved on every access: it uses the active container's main screen, or the
        /// single-screen instance when no container is active.
        /// </summary>
        private UINext.Compatibility.ISchematicReportHandler schematicHandler
        {
            get
            {
                AppContainer ac = AppContainer.ActiveContainer;
                return (ac == null) ? ModelMaker.MainScreenFactory.SingleScreenInstance.SchematicReportHandler : ac.MainScreen.SchematicReportHandler;
            }
        }

        public ActualsHelper(FenbeRo.IProject diag)
        {
            // A null diagram is accepted only while UIGlobals.PauseUpdates is set. Otherwise
            // construction throws.
            if (!ModelMaker.UIGlobals.PauseUpdates && diag == null) throw new ArgumentNullException("diag");
            AutoAddActuals = true;
            Diagram = diag;
        }

        /// <summary>
        /// Both nodes come from AddVariable and are then moved: the constant date goes to
        /// InputsGroup and the computed date goes to FlagsGroup. The returned First forecast date
        /// is later handed to the flag loader.
        /// </summary>
        private FenbeRo.IEquationNode addInputReturnFirstForecastDate(FenbeRo.IGroupNode InputsGroup, FenbeRo.IGroupNode FlagsGroup)
        {
            LastActualsDate = schematicHandler.AddVariable();
            LastActualsDate.Name = "Last actuals date";
            LastActualsDate.IsConstant = true;
            LastActualsDate.Units = new Unit("Date");
            LastActualsDate.Visible = true;
            LastActualsDate.StandardName = FenbeRo.StandardNameEnum.LastActualsDate;
            // Detaches the node from the group AddVariable placed it in, so it ends up in
            // InputsGroup only.
            LastActualsDate.Group.RemoveChild(LastActualsDate);
            InputsGroup.Children.Add(LastActualsDate);

            FenbeRo.IEquationNode FirstForecastDate = schematicHandler.AddVariable();
            FirstForecastDate.Name = "First forecast date";
            FirstForecastDate.Units = new Unit("Date");
            FirstForecastDate.EquationOBXInternal = LastActualsDate.VarNameInEquationFormat + "+1";
            FirstForecastDate.Visible = true;
            FirstForecastDate.Group.RemoveChild(FirstForecastDate);
            FlagsGroup.Children.Add(FirstForecastDate);

            // Run after the equation is set, because the equation now references LastActualsDate.
            DiagramValidator.EquationConsistentWithDiagram(FirstForecastDate);
            return FirstForecastDate;
        }

        /// <summary>
        /// The order matters: the date nodes must exist before addActualsFlags passes them to the
        /// library loader, and ActualsGroup must exist before any actuals node is added to it. Both
        /// group arguments are required.
        /// </summary>
        public void AddActuals(FenbeRo.IGroupNode InputsGroup, FenbeRo.IGroupNode FlagsGroup, bool AddActualsForExisting)
        {
            if (null == InputsGroup) throw new ArgumentNullException("InputsGroup");
            if (null == FlagsGroup) throw new ArgumentNullException("FlagsGroup");

            List<FenbeRo.IStockNode> stockNodesToRevalidate = new List<FenbeRo.IStockNode>();

            // 1. Add the inputs
            FenbeRo.IEquationNode FirstForecastDate = addInputReturnFirstForecastDate(InputsGroup, FlagsGroup);

            ActualsGroup = NodeFactory.Instance.GroupNode(Diagram);
            ActualsGroup.Name = "Actuals";

            // 2. Add the flags
            addActualsFlags(FlagsGroup, FirstForecastDate);

            // When false, only the date inputs, the flags and an empty Actuals group are added.
            if (AddActualsForExisting)
            {
                addActualsForAllExistingReportLines(stockNodesToRevalidate);
            }

            // 3. Move the actuals group to the right place
            ActualsGroup.MoveToGroup(InputsGroup);

            // Checks every report line's node, not only the ones changed here.
            checkReportLinesConsistentWithDiagram();
            // The stock list passes as IEnumerable of equation nodes through covariance.
            revalidateLinks(stockNodesToRevalidate);

            Diagram.Dirty = true;
        }

        private void addActualsForAllExistingReportLines(List<FenbeRo.IStockNode> stockNodesToRevalidate)
        {
            List<FenbeRo.IReport> rs = getAllReports();
            foreach (FenbeRo.IReport tReport in rs)
            {
                addActualsForReport(tReport, stockNodesToRevalidate);
            }
        }

        /// <summary>
        /// A null collection does nothing. Nodes with no parent are skipped.
        /// </summary>
        private static void revalidateLinks(IEnumerable<FenbeRo.IEquationNode> pNodes)
        {
            if (pNodes == null) return;
            foreach (FenbeRo.IEquationNode n in pNodes.Where(x => x.Parent != null))
            {
                DiagramValidator.EquationConsistentWithDiagram(n);
            }
        }

        private void checkReportLinesConsistentWithDiagram()
        {
            // but check all report lines are consistent with the diagram
            List<FenbeRo.IReport> rs = getAllReports();
            foreach (FenbeRo.IReport tReport in rs)
            {
                foreach (FenbeRo.IReportLine rl in tReport.ReportLines.Where(x => x.AssociatedSchematicNode != null))
                {
                    DiagramValidator.EquationConsistentWithDiagram(rl.AssociatedSchematicNode);
                }
            }
        }

        private void addActualsForReport(FenbeRo.IReport tReport, List<FenbeRo.IStockNode> stockNodesToRevalidate)
        {
            // Only the filtered lines get actuals. Revalidation is left to the caller's collected
            // stock list.
            List<FenbeRo.IReportLine> lines = linesThatNeedActuals(tReport.ReportLines);

            foreach (FenbeRo.IReportLine tReportLine in lines)
            {
                addActualsForOneReportLine(tReportLine, stockNodesToRevalidate);
            }
        }

        /// <summary>
        /// A null report throws, but a report whose ReportLines is null is silently ignored.
        /// </summary>
        public void AddActualsAndLinks(FenbeRo.IReport pReport)
        {
            if (pReport == null) throw new ArgumentNullException("pReport");
            if (pReport.ReportLines == null) return;
            AddActualsAndLinks(pReport.ReportLines);
        }

        public void AddActualsAndLinks(FenbeRo.IReportLine pLine)
        {
            if (pLine == null) throw new ArgumentNullException("pLine");
            var lines = new List<FenbeRo.IReportLine>();
            lines.Add(pLine);
            AddActualsAndLinks(lines);
        }

        /// <summary>
        /// Each report is handled by a separate call, so each revalidates its own stocks and marks
        /// the diagram dirty again. Without a diagram or reports this does nothing.
        /// </summary>
        public void AddActualsAndLinks()
        {
            if (null == Diagram) return;
            var rs = Diagram.Reports;
            if (null == rs) return;
            foreach (var r in rs)
            {
                AddActualsAndLinks(r);
            }
        }

        /// <summary>
        /// Only stock nodes that receive new actuals in this call are revalidated. Dirty is set
        /// only when a diagram exists.
        /// </summary>
        public void AddActualsAndLinks(IEnumerable<FenbeRo.IReportLine> pLines)
        {
            if (pLines == null) throw new ArgumentNullException("pLines");

            List<FenbeRo.IStockNode> stockNodesToRevalidate = new List<FenbeRo.IStockNode>();

            List<FenbeRo.IReportLine> lines = linesThatNeedActuals(pLines);

            foreach (FenbeRo.IReportLine tReportLine in lines)
            {
                addActualsForOneReportLine(tReportLine, stockNodesToRevalidate);
            }

            revalidateLinks(stockNodesToRevalidate);

            if (null != Diagram)
            {
                Diagram.Dirty = true;
            }
        }

        /// <summary>
        /// Skips summing, subtotal and PutCalcOnReport lines, lines with no associated node, and
        /// lines whose node is a sum of above, an input or a placeholder. For example, a line
        /// linked to a calculated node is kept, while one linked to an input is dropped.
        /// </summary>
        private static List<FenbeRo.IReportLine> linesThatNeedActuals(IEnumerable<FenbeRo.IReportLine> pLines)
        {
            List<FenbeRo.IReportLine> lines = new List<FenbeRo.IReportLine>();
            foreach (FenbeRo.IReportLine tReportLine in pLines)
            {
                if (tReportLine.IsSumOfAbove || tReportLine.SubTotalNotSumOfAbove || tReportLine.PutCalcOnReport)
                {
                    continue;
                }

                FenbeRo.IEquationNode tAssociatedNode = tReportLine.AssociatedSchematicNode;
                if (null != tAssociatedNode &&
                    !tAssociatedNode.IsSumOfAbove && !tAssociatedNode.IsInput && !tAssociatedNode.IsPlaceholder)
                {
                    lines.Add(tReportLine);
                }
            }
            return lines;
        }

        /// <summary>
        /// Stock nodes are handled only when they have neither an actuals flag nor actuals, and
        /// they are queued for later revalidation. Any other node goes through
        /// AddActualsForOneEquationNode, which returns existing actuals instead of adding a
        /// duplicate.
        /// </summary>
        private void addActualsForOneReportLine(FenbeRo.IReportLine tReportLine, List<FenbeRo.IStockNode> stockNodesToRevalidate)
        {
            FenbeRo.IStockNode tAssociatedNodeAsStock = tReportLine.AssociatedSchematicNode as FenbeRo.IStockNode;
            if (null != tAssociatedNodeAsStock)
            {
                if (null == tAssociatedNodeAsStock.ActualsFlag && !tReportLine.AssociatedSchematicNode.HasActuals)
                {
                    AddActualsForOneBalance(tAssociatedNodeAsStock);
                    stockNodesToRevalidate.Add((FenbeRo.IStockNode)tReportLine.AssociatedSchematicNode); // will revalidate these later
                }

                // else: if its changed to a normal node, report line will handle itself. if has actuals or actualsflag, the report line needs to worry about linking
            }
            else
            {
                FenbeRo.IEquationNode toLink = AddActualsForOneEquationNode(tReportLine.AssociatedSchematicNode);
                if (null != toLink)
                {
                    // toLink is either the node's existing actuals or the one just assigned by
                    // addActualsEquivalent. A null result, when the flag is missing, leaves the
                    // node unchanged.
                    tReportLine.AssociatedSchematicNode.Actuals = toLink;
                }
            }
        }

        /// <summary>
        /// Unlike equation nodes, a stock keeps its equation and instead has ActualsFlagNode
        /// applied through ApplyFlag. This throws via addActualsEquivalent if the stock already has
        /// actuals.
        /// </summary>
        public FenbeRo.IEquationNode AddActualsForOneBalance(FenbeRo.IStockNode tAssociatedNodeAsStock)
        {
            tAssociatedNodeAsStock.Actuals = addActualsEquivalent(tAssociatedNodeAsStock, false);
            tAssociatedNodeAsStock.ApplyFlag(ActualsFlagNode, null);
            // leave closing as is

            return tAssociatedNodeAsStock.Actuals;
        }

        /// <summary>
        /// Takes one of three paths: a missing flag alerts and returns null, existing actuals are
        /// returned untouched, and otherwise a new actuals node is created. For a new node, the
        /// units are cloned (null stays null), the original equation is rewritten to switch on the
        /// flag, and the new node's outgoing links are hidden.
        /// </summary>
        public FenbeRo.IEquationNode AddActualsForOneEquationNode(FenbeRo.IEquationNode nodeToAddFor)
        {
            if (null == nodeToAddFor) throw new ArgumentNullException("nodeToAddFor");

            if (null == ActualsFlagNode)
            {
                Messaging.ShowAlert("Can't find the actuals flag. Please check that it is in the model.");
                return null;
            }

            if (nodeToAddFor.HasActuals)
            {
                return nodeToAddFor.Actuals;
            }
            FenbeRo.IEquationNode tActualEquiv = addActualsEquivalent(nodeToAddFor, false);
            tActualEquiv.Units = nodeToAddFor.Units?.Clone();
            setEquationToActualsOrForecasts(nodeToAddFor, tActualEquiv, ActualsFlagNode);
            foreach (FenbeRo.IMMLink l in tActualEquiv.GetAllOutgoingLinks())
            {
                l.Visible = false;
            }

            return tActualEquiv;
        }

        private FenbeRo.IEquationNode addActualsEquivalent(FenbeRo.IEquationNode pNode, bool replaceExisting)
        {
            // Every caller here passes false, so existing actuals always cause this to throw.
            if (!replaceExisting && pNode.HasActuals)
            {
                throw new InvalidOperationException(pNode.Name + " already has actuals.. cannot add again");
            }

            FenbeRo.IEquationNode toRet = schematicHandler.AddVariable();
            // The name starts from the node's standard actuals name and is made unique against all
            // diagram nodes.
            toRet.Name = VariableNode.findUnusedName(pNode.StandardActualsName(), Diagram.Nodes);

            // ActualsGroup must already exist, and it is only assigned in AddActuals.
            ActualsGroup.Children.Add(toRet);
            if (pNode.HasDimensions)
            {
                // A new dimensions collection is filled with the same dimension objects, so the
                // two nodes do not share one collection.
                FenbeRo.MMDimensions dims = new FenbeRo.MMDimensions();
                foreach (FenbeRo.MMDimension d in pNode.Dimensions)
                {
                    dims.Add(d);
                }
                toRet.Dimensions = dims;
            }
            pNode.Actuals = toRet;
            return toRet;
        }

        private static void setEquationToActualsOrForecasts(FenbeRo.IEquationNode originalNode, FenbeRo.IEquationNode actualsEquiv, FenbeRo.IEquationNode actualsFlagNode)
        {
            // If any argument is missing, the issue is reported through telemetry and the equation
            // is left as it was.
            if (originalNode == null || actualsEquiv == null || actualsFlagNode == null)
            {
                FenbeRo.Telemetry.SubmitIssue("Could not set the actuals for a new report line", null);
                return;
            }
            string originalEquation = originalNode.EquationOBXInternal;
            if (string.IsNullOrEmpty(originalEquation))
            {
                // An empty equation becomes 0, so forecast periods yield zero. For example, with
                // flag F, actuals A and equation Price*Volume, the result is
                // IF(F=1,A,Price*Volume), using each node's equation-format name.
                originalEquation = "0";
            }
            originalNode.EquationOBXInternal = "IF(" + actualsFlagNode.VarNameInEquationFormat + "=1," + actualsEquiv.VarNameInEquationFormat + "," + originalEquation + ")";
        }

        private void addActualsFlags(FenbeRo.IGroupNode FlagsGroup, FenbeRo.IEquationNode firstForecastDate)
        {
            // The library loader builds the flags from the two date nodes. The actuals-period and
            // last-actuals-period flags are dereferenced directly, while the forecast flag is
            // optional.
            FactorFactory libFact = new FactorFactory(FenbeRo.ModelMakerOptions.LibraryLocation);
            libFact.LoadActualsFlags(Diagram, LastActualsDate, firstForecastDate);

            ActualsFlagNode = libFact.ActualsPeriodFlagNode;
            ActualsFlagNode.NumberFormatOverride = "_(#,##0_)_%;(#,##0)_%;_(\"–\"_)_%;_(@_)_%";

            LastActualsFlagNode = libFact.LastActualsPeriodFlagNode;
            LastActualsFlagNode.NumberFormatOverride = "_(#,##0_)_%;(#,##0)_%;_(\"–\"_)_%;_(@_)_%";

            FenbeRo.IEquationNode aFF = libFact.ForecastPeriodFlagNode;
            if (aFF != null)
            {
                aFF.NumberFormatOverride = "_(#,##0_)_%;(#,##0)_%;_(\"–\"_)_%;_(@_)_%";
            }

            // Each loaded flag is removed from the top level or from its current group and placed
            // in FlagsGroup. Its child equation nodes are then revalidated.
            foreach (var f in libFact.ActualsFlags)
            {
                var fNode = f.Value;
                if (fNode.IsTopLevelNode)
                {
                    Diagram.TopLevelNodes.Remove(fNode);
                }
                else
                {
                    fNode.Group.RemoveChild(fNode);
                }
                FlagsGroup.Children.Add(fNode);
                foreach (var c in fNode.Children.OfType<FenbeRo.IEquationNode>().ToList())
                {
                    DiagramValidator.EquationConsistentWithDiagram(c);
                }
            }
        }

        private List<FenbeRo.IReport> getAllReports()
        {
            // Returns a copied list of the diagram's reports.
            return Diagram.Reports.ToList();
        }

        /// <summary>
        /// Refreshes the date and actuals flag nodes, looking each up by its standard name when
        /// unset. An alert appears for each one that is missing, and the result is true only if
        /// both are found. LastActualsFlagNode is not checked.
        /// </summary>
        public bool CheckActualsNodesOK()
        {
            LastActualsDate = checkExistsAndOnDiagram(LastActualsDate, Diagram, FenbeRo.StandardNodeNames.StandardNameForNode(FenbeRo.StandardNameEnum.LastActualsDate));
            ActualsFlagNode = checkExistsAndOnDiagram(ActualsFlagNode, Diagram, FenbeRo.StandardNodeNames.StandardNameForNode(FenbeRo.StandardNameEnum.ActualsPeriod, true));

            return (null != LastActualsDate && null != ActualsFlagNode);
        }
    }
}
