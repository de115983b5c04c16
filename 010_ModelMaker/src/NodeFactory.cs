/*
 * Builds project objects: equation, stock, header and group nodes, reports, dashboards, report
 * lines and headers, links, units and importers. Nodes are added to the given project's Nodes,
 * while reports and dashboards go through an overload that does nothing. Built-in groups start as
 * plain groups from GroupNode and are then given a role or fixed name, and most are made
 * non-deletable and non-foldable. A single shared instance is created on the first read of
 * Instance.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using FenbeRo;
using System.Globalization;

namespace ModelMaker
{
    public class NodeFactory : INodeFactory
    {
        /// <summary>
        /// Base names handed to the project's UnusedName, except for groups, which take their name
        /// directly.
        /// </summary>
        private const string defaultVarNodeName = "New item";
        private const string defaultHeaderName = "New header";
        private const string defaultSubHeaderName = "New sub-header";
        private const string defaultGroupNodeName = "New sheet";

        public ITimeNode TimeNode()
        {
            return new TimeNode();
        }
        static NodeFactory sharedInstance;

        /// <summary>
        /// Creates the shared factory on first access and returns the same object on later reads.
        /// </summary>
        public static INodeFactory Instance
        {
            get
            {
                if (sharedInstance == null) { sharedInstance = new NodeFactory(); }
                return sharedInstance;
            }
        }

        /// <summary>
        /// Create a variable node in project.
        /// </summary>
        public IEquationNode VariableNode(IProject parent)
        {
            if (parent == null) { throw new ArgumentNullException(nameof(parent)); }
            // The name comes from the project's UnusedName and the units from its DefaultUnit; the
            // node is then added to the project.
            VariableNode node = new VariableNode(parent.UnusedName(false, defaultVarNodeName));
            node.Units = parent.DefaultUnit;
            addToParent(parent, node);
            return node;
        }

        public IStockNode StockNode(IProject parent)
        {
            if (parent == null) { throw new ArgumentNullException(nameof(parent)); }
            // The stock node refers to the project's PeriodNumber node by its actual name. When no
            // such node is found, the standard name for PeriodNumber is used instead.
            IEquationNode stdNode = parent.FindStandardNode(StandardNameEnum.PeriodNumber, true, false);
            string refEqnName;
            if (stdNode == null)
            {
                refEqnName = StandardNodeNames.StandardNameForNode(StandardNameEnum.PeriodNumber);
            }
            else
            {
                refEqnName = stdNode.Name;
            }
            StockNode node = new StockNode(parent.UnusedName(true, defaultVarNodeName), refEqnName);
            node.Units = parent.DefaultUnit;
            addToParent(parent, node);
            return node;
        }

        /// <summary>
        /// The header is an ordinary VariableNode; only its default name differs between header and
        /// sub-header.
        /// </summary>
        public IEquationNode HeaderNode(IProject parent, bool subHeader)
        {
            if (parent == null) { throw new ArgumentNullException(nameof(parent)); }
            string defaultName;
            if (subHeader)
            {
                defaultName = defaultSubHeaderName;
            }
            else
            {
                defaultName = defaultHeaderName;
            }
            VariableNode node = new VariableNode(parent.UnusedName(false, defaultName));
            node.Units = parent.DefaultUnit;
            addToParent(parent, node);
            return node;
        }

        /// <summary>
        /// No null check. A null project yields a group that is never added to any project. The
        /// name "New sheet" is assigned without making it unique.
        /// </summary>
        public IGroupNode GroupNode(IProject parent)
        {
            GroupNode node = new GroupNode();
            node.Name = defaultGroupNodeName;
            node.Foldable = true;
            node.AllowAddChildren = true;
            node.AllowRemoveChildren = true;
            node.AllowIncomingLinks = false;
            node.AllowOutgoingLinks = false;
            node.Visible = true;
            addToParent(parent, node);
            return node;
        }

        public IGroupNode UnallocatedGroupNode(IProject parent)
        {
            // The Unallocated role setter renames the group to "Unallocated", replacing "New
            // sheet". The group is already in the project by then.
            IGroupNode res = this.GroupNode(parent);
            GroupNode grpNode = (GroupNode)res;
            grpNode.IsUnallocatedGroup = true;
            grpNode.Deletable = false;
            grpNode.Foldable = false;
            return res;
        }
        public IGroupNode FactorsGroupNode(IProject parent)
        {
            IGroupNode res = this.GroupNode(parent);
            GroupNode grpNode = (GroupNode)res;
            // The Time role setter renames this group to "Time".
            grpNode.IsTimeAndFlagsGroup = true;
            grpNode.Deletable = false;
            grpNode.Foldable = false;
            return res;
        }
        public IGroupNode InputGroupNode(IProject parent)
        {
            IGroupNode res = this.GroupNode(parent);
            GroupNode grpNode = (GroupNode)res;
            // The Inputs role setter renames this group to "Inputs".
            grpNode.IsInputsGroup = true;
            grpNode.Deletable = false;
            grpNode.Foldable = false;
            return res;
        }

        /// <summary>
        /// Only the name marks it, so it counts as the optimisation group only while it is
        /// top-level. It stays deletable and foldable.
        /// </summary>
        public IGroupNode OptimisationGroup(IProject parent)
        {
            IGroupNode node = this.GroupNode(parent);
            node.Name = "Optimisation";
            return node;
        }

        public IGroupNode HistoricsGroup(IGroupNode optimisationGroup)
        {
            // Created in the optimisation group's project, renamed, then moved under the
            // optimisation group, which is where IsHistoricsSection expects it.
            IGroupNode node = this.GroupNode(optimisationGroup.Parent);
            node.Name = "Historics";
            node.MoveToGroup(optimisationGroup);
            return node;
        }



        /// <summary>
        /// Create an empty report
        /// </summary>
        /// <param name="parent"></param>
        /// <returns></returns>
        public IReport Report(IProject parent)
        {
            if (parent == null) { throw new ArgumentNullException(nameof(parent)); }
            Report res = new Report(parent);
            var timeNode = parent.TimeNode(TimeAxis.Primary);
            res.YearEndBasis = PeriodEndBasis.ModelYearEnd;
            // Takes its time step from the primary time node, or Year when the project has none.
            if (timeNode == null) { res.TimeStep = timeStep.Year; } else { res.TimeStep = timeNode.TimeStep; }
            res.Title = findUnusedReportName(parent.Reports);
            addToParent(parent, res);
            res.HasDefaultName = true;
            return res;
        }

        /// <summary>
        /// Create a report line for an equation node
        /// </summary>
        public IReportLine ReportLine(IEquationNode selectedEquationNode, IReport activeReport)
        {
            // The equation node is cast to VariableNode. The line is not added to the report here.
            ReportLine line = new ReportLine((VariableNode)selectedEquationNode, activeReport);
            line.HasDefaultName = true;
            return line;
        }

        /// <summary>
        /// Tries "New Report 1", "New Report 2" and so on, returning the first title not in use
        /// with an exact-case match. If only "New Report 2" exists, the result is "New Report 1".
        /// </summary>
        private static string findUnusedReportName(ObservableCollection<IReport> existingPages)
        {
            string testName;
            int idx = 1;
            do
            {
                testName = "New Report " + idx.ToString(CultureInfo.CurrentCulture);
                idx++;
            }
            while (existingPages.Where(x => (x.Title ?? "") == (testName ?? "")).Any());

            return testName;
        }

        private static void addToParent(IProject diagram, INode node)
        {
            // A null project leaves the node unattached rather than throwing.
            if (diagram != null) { diagram.Nodes.Add(node); }
        }

        /// <summary>
        /// A report is not a node: its callers add it to the project's Reports themselves.
        /// </summary>
        private static void addToParent(IProject diagram, IReport report)
        {
        }


        public string varNameInternalFormat(string varName)
        {
            // Delegates to the static formatter on VariableNode.
            return ModelMaker.VariableNode.varNameInternalFormat(varName);
        }

        public IImporter Importer()
        {
            return new Importer();

        }

        public IMMLink MMLink(IEquationNode fromNode, IEquationNode toNode)
        {
            // Both ends are cast to Node before the link is built.
            return new MMLink((Node)fromNode, (Node)toNode);
        }

        public IUnit Unit(string UnitText)
        {
            // The same text is used for both constructor arguments.
            return new Unit(UnitText, UnitText);
        }
        public IGroupNode ChecksGroupNode(IProject parent)
        {
            IGroupNode res = this.GroupNode(parent);
            GroupNode grpNode = (GroupNode)res;
            // The exact name "Model Checks" is what IsChecksGroup later recognises.
            grpNode.Name = "Model Checks";
            grpNode.Deletable = false;
            grpNode.Foldable = false;
            return res;
        }

        public IGroupNode AlertsGroupNode(IProject parent)
        {
            IGroupNode res = this.GroupNode(parent);
            GroupNode grpNode = (GroupNode)res;
            grpNode.Name = "Model Alerts";
            grpNode.Deletable = false;
            grpNode.Foldable = false;
            return res;
        }

        public IGroupNode ChecksAndAlertsGroupNode(IProject parent)
        {
            IGroupNode res = this.GroupNode(parent);
            GroupNode grpNode = (GroupNode)res;
            // IsChecksAndAlertsGroup recognises this name only on a top-level group.
            grpNode.Name = "Model Checks and Alerts";
            grpNode.Deletable = false;
            grpNode.Foldable = false;
            return res;
        }

        /// <summary>
        /// Same set-up as a report, but it has the fixed title "Dashboard" and no default-name
        /// flag.
        /// </summary>
        public IDashboard Dashboard(IProject parent)
        {
            if (parent == null) { throw new ArgumentNullException(nameof(parent)); }
            Dashboard res = new Dashboard(parent);
            var timeNode = parent.TimeNode(TimeAxis.Primary);
            res.YearEndBasis = PeriodEndBasis.ModelYearEnd;
            if (timeNode == null) { res.TimeStep = timeStep.Year; } else { res.TimeStep = timeNode.TimeStep; }
            res.Title = "Dashboard";
            addToParent(parent, res);
            return res;
        }

        public IReportLine ReportHeader(IReport report, int headerLevel, int? position)
        {
            if (report == null) { throw new ArgumentNullException(nameof(report)); }
            Header header = new Header();
            // The name comes from the report's FindUnusedName with base "Heading".
            header.Name = report.FindUnusedName("Heading");
            // Without a position the header is appended; otherwise it is inserted at that
            // position.
            if (!position.HasValue)
            {
                report.AddLine(header);
            }
            else
            {
                report.AddLine(header, position.Value);
            }
            header.Visible = true;
            header.HeadingLevel = headerLevel;
            // Visibility and level are set after the header is added. The owning project, when
            // there is one, is then marked dirty.
            if (report.Parent != null)
            {
                report.Parent.Dirty = true;
            }
            return header;
        }
    }
}
