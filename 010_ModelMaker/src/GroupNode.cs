/*
 * Models a sheet-like group in a node tree. Its child collection is created bound to this group,
 * and its built-in roles (Time, Inputs, Unallocated, checks, alerts, optimisation, historics,
 * headers, model constants) come from role flags or from fixed names checked against its position
 * in the tree. Recursive queries walk child groups to collect equation nodes, placeholders, unused
 * items and counts. Whether a sheet is laid out across time or across a table of dimensions
 * follows from DimensionsAcross and TimeAxis. Setting a time axis clears the dimensions unless
 * updates are paused, and most setters go through XSet with an undo callback.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using FenbeRo;
using Newtonsoft.Json;

namespace ModelMaker
{
    public class GroupNode : Node, INode, IGroupNode
    {
        /// <summary>
        /// Derived from Comment. The Comment setter raises a change for this property, because
        /// nothing else would tell bindings to re-read it.
        /// </summary>
        [JsonIgnore]
        public bool HasComment => !string.IsNullOrWhiteSpace(this.Comment);
        /// <summary>
        /// Raw stored axis. The TimeAxis getter returns it only when the sheet runs along time, and
        /// otherwise returns Primary or None.
        /// </summary>
        protected TimeAxis _timeAxis;
        /// <summary>
        /// Starts true. The factory turns it off for the Unallocated, Time, Inputs, checks and
        /// alerts groups.
        /// </summary>
        private bool _foldable = true;
        [DefaultValue(false)]
        public bool CollapsedByDefault { get; set; }
        public Color TabOrHeaderColour { get => _tabHeaderColour; set => XSet(nameof(TabOrHeaderColour), ref _tabHeaderColour, value); }
        /// <summary>
        /// Backs IsFlag. The IsFlag getter can also switch it on when the name ends with FLAG.
        /// </summary>
        private bool _isFactorGroup;
        private bool _isUnallocatedGroup;
        private bool _isTimeAndFlagsGroup;
        private bool _isInputsContainerGroup;
        private bool _isImported;
        private bool _folded;
        /// <summary>
        /// Starts as "" rather than null, so HasComment is false and Comment reads empty on a new
        /// group.
        /// </summary>
        private string _comment = "";
        private bool _allowAddChildren;
        private bool _allowRemoveChildren;
        /// <summary>
        /// Created up front. The getter recreates it if a null was stored, so readers never see
        /// null.
        /// </summary>
        private MMDimensions _dimensionsAcross = new MMDimensions();
        private Color _tabHeaderColour;
        private string _nameOfGroup;
        private bool _editingName;
        /// <summary>
        /// An empty value means "no override", and DisplayName then falls back to Name.
        /// </summary>
        private string _displayName;
        /// <summary>
        /// The child collection is handed this group so that it is tied to its owning group from
        /// the start.
        /// </summary>
        public GroupNode() : base()
        {
            Children = new GroupNodeChildCollection(this);
        }
        /// <summary>
        /// Copies the name, comment, raw time axis, role flags and add/remove permissions. Fold
        /// state, display name, colour and dimensions across are not copied here.
        /// </summary>
        public GroupNode(GroupNode prototype) : base(prototype)
        {
            // This runs the Name override, so the copy's display name is cleared unless alerts are
            // suppressed.
            Name = prototype.Name;
            _comment = prototype._comment;
            _timeAxis = prototype._timeAxis;
            _isFactorGroup = prototype._isFactorGroup;
            _isUnallocatedGroup = prototype._isUnallocatedGroup;
            _isTimeAndFlagsGroup = prototype._isTimeAndFlagsGroup;
            _isInputsContainerGroup = prototype._isInputsContainerGroup;
            _isImported = prototype._isImported;
            AllowAddChildren = prototype.AllowAddChildren;
            AllowRemoveChildren = prototype.AllowRemoveChildren;

            Children = new GroupNodeChildCollection(this);
            // Only children that are Node are cloned, each with Clone(false), and they are added
            // in the prototype's order.
            foreach (var child in prototype.Children.OfType<Node>())
            {
                INode newChild = child.Clone(false);
                Children.Add(newChild);
            }
        }

        public override string ToString()
        {
            return $"GroupNode '{Name}'";
        }

        /// <summary>
        /// Reports whether a node may be placed in this group. Inputs groups reject calculated
        /// items unless AllowSimpleCalcsInputs is set, and built-in groups are rejected anywhere
        /// except a Headers group going into the Time group. For example, an equation with
        /// precedents dropped on Inputs gives false, while an input with precedents gives true.
        /// </summary>
        public virtual bool AcceptsChildNode(INode child)
        {
            // Never changes, so the result is true whenever no early return fires.
            bool acceptable = true;
            IGroupNode groupChild = child as IGroupNode;
            IEquationNode eqnChild = child as IEquationNode;
            if (IsInputsGroup && !ModelMakerOptions.AllowSimpleCalcsInputs)
            {
                if (eqnChild != null)
                {
                    if (!noPrecedents(eqnChild)) { return false; }
                }
                if (groupChild != null)
                {
                    // A group is refused if any equation at any depth inside it has precedents.
                    if (!noPrecedents(groupChild)) { return false; }
                }
            }

            if (groupChild != null && groupChild.IsBuiltIn)
            {
                // The only built-in group accepted is a header group moved into the Time group.
                if (!(IsTimeAndFlagsGroup && groupChild.IsHeaderGroup))
                {
                    return false;
                }
            }
            return acceptable;
        }

        /// <summary>
        /// Any of these characters anywhere in a name makes it invalid.
        /// </summary>
        private static string[] invalidChars = new[] { "/", "\\", "*", "?", ":", "[", "]" };

        /// <summary>
        /// Null or empty names fail, as do names containing a listed character and the whole names
        /// HISTORY or STYLES in any case. "Costs: Q1" fails on the colon, "history" fails, and
        /// "History 1" passes. A name of only spaces passes.
        /// </summary>
        public static bool IsValidName(string testName)
        {
            if (string.IsNullOrEmpty(testName)) { return false; }
            for (int i = 0; i < invalidChars.Length; i++)
            {
                if (testName.Contains(invalidChars[i]))
                {
                    return false;
                }
            }
            if (testName.ToUpperInvariant() == "HISTORY") { return false; }
            if (testName.ToUpperInvariant() == "STYLES") { return false; }
            return true;
        }

        public bool IsValidGroupName(string testName)
        {
            return IsValidName(testName);
        }

        /// <summary>
        /// True when every equation inside the group and its subgroups is precedent-free. A null
        /// child collection counts as true, and children that are neither equations nor groups are
        /// ignored.
        /// </summary>
        private static bool noPrecedents(IGroupNode item)
        {
            if (item.Children == null) { return true; }
            foreach (INode node in item.Children)
            {
                if ((node is IEquationNode) && !noPrecedents(node as IEquationNode)) { return false; }
                if ((node is IGroupNode) && !noPrecedents(node as IGroupNode)) { return false; }
            }
            return true;
        }
        private static bool noPrecedents(IEquationNode item)
        {
            // Placeholders and inputs count as precedent-free even when HasPrecedents is set.
            if (item.IsPlaceholder) { return true; }
            if (item.IsInput) { return true; }
            return !item.HasPrecedents;
        }

        /// <summary>
        /// After the base handling, each VariableNode in this group and its subgroups is told the
        /// group changed. The subgroups themselves are not called here.
        /// </summary>
        internal override void OnGroupChanged()
        {
            base.OnGroupChanged();

            if (Children != null && Children.Any())
            {
                foreach (VariableNode child in ChildrenEqnNodesIncludingSubGroups().OfType<VariableNode>())
                {
                    child.OnGroupChanged();
                }
            }
        }

        /// <summary>
        /// Pre-order walk: each child comes before its own descendants. Children A (holding B) and
        /// C give [A, B, C].
        /// </summary>
        public override IList<INode> GetDescendants()
        {
            List<INode> res = new List<INode>();
            foreach (INode child in Children)
            {
                res.Add(child);
                res.AddRange(child.GetDescendants());
            }
            return res;
        }
        /// <summary>
        /// Only direct children are searched. The first occurrence is removed, and false is
        /// returned when the node is absent.
        /// </summary>
        public bool RemoveChild(INode node)
        {
            if (Children.Contains(node))
            {
                Children.RemoveAt(Children.IndexOf(node));
                return true;
            }
            return false;
        }

        /// <summary>
        /// Checks the direct children first, then recurses into each child group in order, stopping
        /// at the first hit.
        /// </summary>
        public bool ContainsIncludingInSubGroups(INode item)
        {
            if (!HasChildren) { return false; }
            if (Children.Contains(item)) { return true; }
            foreach (IGroupNode subgroup in Children.OfType<IGroupNode>())
            {
                if (subgroup.ContainsIncludingInSubGroups(item)) { return true; }
            }
            return false;
        }
        /// <summary>
        /// Raises a change for TimeAxis without storing anything, so bindings re-read the computed
        /// getter.
        /// </summary>
        public void OnTimeUpdated()
        {
            RaisePropertyChanged(nameof(TimeAxis));
        }


        /// <summary>
        /// Collects input equations from this group and its subgroups. It returns an empty list
        /// inside the Inputs group or any group whose UltimateParentGroup is the Inputs group.
        /// </summary>
        [JsonIgnore]
        public IEnumerable<IEquationNode> Placeholders
        {
            get
            {
                if (!HasChildren) { return new List<IEquationNode>(); }
                if (IsInputsGroup || UltimateParentGroup.IsInputsGroup) { return new List<IEquationNode>(); }
                List<IEquationNode> res = new List<IEquationNode>();
                foreach (object child in Children)
                {
                    if (child is IGroupNode) { res.AddRange(((IGroupNode)child).Placeholders); }
                    if (child is IEquationNode)
                    {
                        IEquationNode eqNode = (IEquationNode)child;
                        if (eqNode.IsInput) { res.Add(eqNode); }
                    }
                }
                return res;
            }
        }

        /// <summary>
        /// Recursively collects stock children that are not report line items but do have
        /// dependents. Stock children are read through IEquationNode.
        /// </summary>
        [JsonIgnore]
        public IEnumerable<IEquationNode> UnmergedBalancesThatAreNotOutputs
        {
            get
            {
                if (!HasChildren) { return new List<IEquationNode>(); }
                List<IEquationNode> res = new List<IEquationNode>();
                foreach (object child in Children)
                {
                    if (child is IGroupNode) { res.AddRange(((IGroupNode)child).UnmergedBalancesThatAreNotOutputs); }
                    if (child is IStockNode)
                    {
                        IEquationNode eqNode = (IEquationNode)child;
                        if (!eqNode.IsReportLineItem && eqNode.HasDependents) { res.Add(eqNode); }
                    }
                }
                return res;
            }
        }

        /// <summary>
        /// Recursively collects equation nodes that are neither report line items nor have
        /// dependents.
        /// </summary>
        [JsonIgnore]
        public IEnumerable<IEquationNode> UnusedItems
        {
            get
            {
                if (!HasChildren) { return new List<IEquationNode>(); }
                List<IEquationNode> res = new List<IEquationNode>();
                foreach (object child in Children)
                {
                    if (child is IGroupNode) { res.AddRange(((IGroupNode)child).UnusedItems); }
                    if (child is IEquationNode)
                    {
                        IEquationNode eqNode = (IEquationNode)child;
                        if (!eqNode.IsReportLineItem && !eqNode.HasDependents) { res.Add(eqNode); }
                    }
                }
                return res;
            }
        }

        /// <summary>
        /// Returns 0 when there is no project or no top-level list. For a group that is not in that
        /// list, IndexOf gives -1.
        /// </summary>
        public int IndexInParent { get { return (Parent == null || Parent.TopLevelNodes == null) ? 0 : Parent.TopLevelNodes.IndexOf(this); } }
        public bool HasOneSheetPerElem { get { return OneSheetPerElem != null && OneSheetPerElem.Any(); } }
        public MMDimensions OneSheetPerElem { get; set; }
        /// <summary>
        /// A rename clears any display-name override unless alerts are suppressed, so the new name
        /// shows.
        /// </summary>
        public override string Name
        {
            get { return base.Name; }
            set
            {
                base.Name = value;
                if (!UIGlobals.SuppressAlerts)
                {
                    _displayName = "";
                }
            }
        }

        /// <summary>
        /// Setting the value to empty or to the current Name stores "", which keeps the display
        /// name following later renames.
        /// </summary>
        public string DisplayName
        {
            get
            {
                if (string.IsNullOrEmpty(_displayName))
                {
                    return Name;
                }
                else
                {
                    return _displayName;
                }
            }
            set
            {
                if (string.IsNullOrEmpty(value) || value == Name)
                {
                    _displayName = "";
                }
                else
                {
                    _displayName = value;
                }
            }
        }
        [JsonIgnore]
        public bool HasChildren { get { return Children.Count > 0; } }

        /// <summary>
        /// XSet records the change for undo. HasComment is then raised separately because it is
        /// derived.
        /// </summary>
        public string Comment { get => _comment;
            set
            {
                XSet(nameof(Comment), ref _comment, value, UndoRedoComment);
                RaisePropertyChanged(nameof(HasComment));
            }
        }

        /// <summary>
        /// Undo and redo write the field directly and skip XSet, so they don't record a further
        /// undo step.
        /// </summary>
        void UndoRedoComment(string state)
        {
            _comment = state;
        }

        /// <summary>
        /// Top-level groups and groups with no containing group are depth 0. A group inside a
        /// top-level group is 1, and the next level down is 2.
        /// </summary>
        [JsonIgnore]
        public int NestingDepth
        {
            get
            {
                if (this.IsTopLevelNode || this.Group == null) { return 0; }
                return this.Group.NestingDepth + 1;
            }
        }

        /// <summary>
        /// On first read it caches the containing group's FullyQualifiedName. The cached value is
        /// kept until it is set to empty again. Setting it also clears the display name unless
        /// alerts are suppressed.
        /// </summary>
        public string NameOfGroup
        {
            get
            {
                if (string.IsNullOrEmpty(_nameOfGroup) && Group != null)
                {
                    _nameOfGroup = Group.FullyQualifiedName;
                }
                return _nameOfGroup;
            }
            set { _nameOfGroup = value; if (!UIGlobals.SuppressAlerts) { _displayName = ""; } }
        }

        /// <summary>
        /// Position among the containing group's children: 0 with no group, and -1 if this group is
        /// not found there.
        /// </summary>
        public int YPosition
        {
            get { return (Group == null ? 0 : Group.Children.IndexOf(this)); }
        }

        /// <summary>
        /// Counts equation nodes only, at every depth; groups themselves add nothing. Children [E1,
        /// G(E2, E3)] give 3.
        /// </summary>
        [JsonIgnore]
        public int CountIncludingSubGroups
        {
            get
            {
                int count = 0;
                foreach (INode child in Children)
                {
                    if (child is IEquationNode) { count++; }
                    if (child is IGroupNode) { count += ((IGroupNode)child).CountIncludingSubGroups; }
                }
                return count;
            }
        }

        /// <summary>
        /// Children with Visible set, in order. An empty list is returned when Children is null.
        /// </summary>
        [JsonIgnore]
        public IList<INode> VisibleChildren => Children?.Where(c => c.Visible)?.ToList() ?? new List<INode>();

        /// <summary>
        /// True when the name of this group is being edited
        /// </summary>
        [JsonIgnore]
        public bool EditingName
        {
            get { return _editingName; }
            set { XSet(nameof(EditingName), ref _editingName, value); }
        }
        /// <summary>
        /// Persisted, unlike Foldable and EditingName, and undoable through its callback.
        /// </summary>
        public bool Folded
        {
            get { return _folded; }
            set { XSet(nameof(Folded), ref _folded, value, UndoRedoFolded); }
        }
        void UndoRedoFolded(bool state)
        {
            _folded = state;
        }
        [JsonIgnore]
        public bool Foldable { get { return _foldable; } set { XSet(nameof(Foldable), ref _foldable, value, UndoRedoFoldable); } }
        void UndoRedoFoldable(bool state)
        {
            _foldable = state;
        }
        /// <summary>
        /// Hides the base Font. Null assignments are ignored, so the previous font is kept.
        /// </summary>
        [JsonIgnore]
        public new object Font
        {
            get
            {
                return base.Font;
            }
            set
            {
                if (value != null)
                {
                    base.Font = value;
                }
            }
        }

        /// <summary>
        /// Direct equation children come first, then each subgroup's equations. [E1, G(E2), E3]
        /// gives [E1, E3, E2], not document order.
        /// </summary>
        public IList<IEquationNode> ChildrenEqnNodesIncludingSubGroups()
        {
            List<IEquationNode> res = new List<IEquationNode>();
            if (HasChildren)
            {
                foreach (IEquationNode eqn in Children.OfType<IEquationNode>())
                {
                    res.Add(eqn);
                }
                foreach (IGroupNode child in Children.OfType<IGroupNode>())
                {
                    foreach (IEquationNode eqn in child.ChildrenEqnNodesIncludingSubGroups())
                    {
                        res.Add(eqn);
                    }
                }
            }
            return res;
        }

        public IList<IEquationNode> ChildrenIncludingSubGroups()
        {
            return ChildrenEqnNodesIncludingSubGroups();
        }

        /// <summary>
        /// Assigned only in the constructors, each time bound to this group.
        /// </summary>
        public ObservableCollection<INode> Children { get; private set; }

        public bool AllowAddChildren { get => _allowAddChildren; set => XSet(nameof(AllowAddChildren), ref _allowAddChildren, value); }
        public bool AllowRemoveChildren { get => _allowRemoveChildren; set => XSet(nameof(AllowRemoveChildren), ref _allowRemoveChildren, value); }

        /// <summary>
        /// Plain field access: no change notification and no undo step.
        /// </summary>
        public bool IsImported { get { return _isImported; } set { _isImported = value; } }

        /// <summary>
        /// Dot-joined names from the outermost group down, for example "Inputs.Model Constants".
        /// </summary>
        [JsonIgnore]
        public string FullyQualifiedName { get { if (Group == null) { return Name; } return Group.FullyQualifiedName + "." + Name; } }

        /// <summary>
        /// True when any one of the nine role checks holds. Several of these are decided by name
        /// and position alone.
        /// </summary>
        [JsonIgnore]
        public bool IsBuiltIn => IsTimeAndFlagsGroup || IsInputsGroup || IsUnallocatedGroup || IsOptimisationGroup || IsHeaderGroup || IsChecksGroup || IsAlertsGroup || IsModelConstantsGroup || IsHistoricsSection;
        [JsonIgnore]
        public bool IsModelConstantsGroupOrSubGroup
        {
            get
            {
                if (IsModelConstantsGroup) { return true; }
                if (Group == null) { return false; }
                return Group.IsModelConstantsGroupOrSubGroup;
            }
        }

        /// <summary>
        /// The exact, case-sensitive name "Model Constants" counts only when its
        /// UltimateParentGroup is the Inputs group. It is false when that group is null.
        /// </summary>
        [JsonIgnore]
        public bool IsModelConstantsGroup
        {
            get
            {
                if ((Name ?? "") == "Model Constants")
                {
                    var parent = UltimateParentGroup;
                    if (parent == null) { return false; }
                    return parent.IsInputsGroup;
                }
                return false;
            }
        }

        /// <summary>
        /// Case-sensitive exact name match; a null name gives false.
        /// </summary>
        public bool IsChecksGroup => (Name ?? "") == "Model Checks";

        public bool IsAlertsGroup => (Name ?? "") == "Model Alerts";

        public bool IsChecksAndAlertsGroup
        {
            get
            {
                // The combined name counts only on a top-level group.
                if (IsTopLevelNode) { return (Name ?? "") == "Model Checks and Alerts"; }
                return false;
            }
        }
        /// <summary>
        /// Setting true renames the group to "Unallocated"; setting false leaves the name
        /// unchanged.
        /// </summary>
        public bool IsUnallocatedGroup
        {
            get { return _isUnallocatedGroup; }
            set
            {
                if (value) { Name = "Unallocated"; }
                _isUnallocatedGroup = value;
            }
        }
        /// <summary>
        /// Setting true renames the group to "Inputs"; setting false keeps the name.
        /// </summary>
        public bool IsInputsGroup
        {
            get { return _isInputsContainerGroup; }
            set
            {
                if (value) { Name = "Inputs"; }
                _isInputsContainerGroup = value;
            }
        }
        /// <summary>
        /// Reading has a side effect: a name ending in FLAG in any case, such as "Growth flag",
        /// sets the backing flag true. A later false from the setter is overridden on the next read
        /// while the name still matches.
        /// </summary>
        public bool IsFlag
        {
            get
            {
                if (Name.ToUpper().EndsWith("FLAG")) { _isFactorGroup = true; }
                return _isFactorGroup;
            }
            set { _isFactorGroup = value; }
        }

        [JsonIgnore]
        public bool IsCompressionGroup => Name == "Model timelines";

        /// <summary>
        /// Matches "Headers" after trimming, in any case, but only when its UltimateParentGroup is
        /// the Time group.
        /// </summary>
        [JsonIgnore]
        public bool IsHeaderGroup
        {
            get
            {
                if ((Name.Trim().ToUpper() ?? "") == ("Headers".ToUpper() ?? ""))
                {
                    var parent = UltimateParentGroup;
                    if (parent == null) { return false; }
                    return parent.IsTimeAndFlagsGroup;
                }
                return false;
            }
        }

        /// <summary>
        /// A top-level group named Optimisation in any case.
        /// </summary>
        [JsonIgnore]
        public bool IsOptimisationGroup => IsTopLevelNode && !string.IsNullOrEmpty(Name) && Name.ToUpperInvariant() == "Optimisation".ToUpperInvariant();

        /// <summary>
        /// Exact name Historics, and only when its containing group is the optimisation group.
        /// </summary>
        [JsonIgnore]
        public bool IsHistoricsSection => Group != null && Group.IsOptimisationGroup && Name == "Historics";

        /// <summary>
        /// Setting true also renames the group to "Time".
        /// </summary>
        public bool IsTimeAndFlagsGroup
        {
            get { return _isTimeAndFlagsGroup; }
            set
            {
                if (value)
                {
                    Name = "Time";
                    _isTimeAndFlagsGroup = true;
                }
                else
                {
                    _isTimeAndFlagsGroup = false;
                }
            }
        }

        /// <summary>
        /// Top-level groups qualify only if not built-in, so the Inputs group itself returns false.
        /// Nested groups qualify when their UltimateParentGroup is the Inputs group.
        /// </summary>
        [JsonIgnore]
        public bool CanHaveDimensionsAcross
        {
            get
            {
                if (IsTopLevelNode) { return !IsBuiltIn; }
                return UltimateParentGroup.IsInputsGroup;
            }
        }

        /// <summary>
        /// Table when dimensions are allowed and non-empty, otherwise Time. Nested groups that may
        /// not carry dimensions inherit their UltimateParentGroup's axis.
        /// </summary>
        [JsonIgnore]
        public SheetXAxisType SheetXAxis
        {
            get
            {
                if (CanHaveDimensionsAcross)
                {
                    if (DimensionsAcross != null && DimensionsAcross.Any()) { return SheetXAxisType.Table; }
                    else { return SheetXAxisType.Time; }
                }
                else
                {
                    if (IsTopLevelNode) { return SheetXAxisType.Time; }

                    return UltimateParentGroup.SheetXAxis;
                }
            }
        }
        public MMDimensions DimensionsAcross
        {
            get
            {
                // Lazily replaces a stored null with an empty set, so callers can call Any()
                // without a null check.
                if (_dimensionsAcross == null) { _dimensionsAcross = new MMDimensions(); }
                return _dimensionsAcross;
            }
            set
            {
                // Allowed while updates are paused, when this group may carry dimensions, or for
                // null. Other cases throw.
                if (UIGlobals.PauseUpdates || CanHaveDimensionsAcross || value == null)
                {
                    if (value == null)
                    {
                        // A null is stored as is and not passed to child groups.
                        SetDimensionsInternal(value);
                        return;
                    }
                    SetDimensionsInternal(value);

                    // Only direct child groups receive the set, through SetDimensionsInternal,
                    // which does not pass it further down. ToList takes a snapshot first.
                    foreach (var child in Children.OfType<IGroupNode>().ToList())
                    {
                        child.SetDimensionsInternal(value);
                    }
                }
                else
                {
                    throw new InvalidOperationException("Can't set dimensions except for top level group or inputs group");
                }


            }
        }

        /// <summary>
        /// Stores through XSet with no permission check and no propagation; both the setter and
        /// child groups rely on this.
        /// </summary>
        public void SetDimensionsInternal(MMDimensions dimensions)
        {
            XSet(nameof(DimensionsAcross), ref _dimensionsAcross, dimensions);
        }
        public TimeAxis TimeAxis
        {
            get
            {
                // With no project, the problem is reported through Telemetry and Primary is
                // returned.
                if (Parent == null)
                {
                    Telemetry.SubmitIssue("Could not find the parent project for " + this.FullyQualifiedName);
                    return TimeAxis.Primary;
                }
                // A project on a hybrid timeline forces Primary, whatever is stored.
                if (Parent.UseHybridTimeline) { return TimeAxis.Primary; }
                if (this.SheetXAxis == SheetXAxisType.Time) { return _timeAxis; }
                return TimeAxis.None;

            }
            set
            {
                // The axis is stored first; clearing the dimensions afterwards takes the null
                // path, which is allowed even when this group may not carry dimensions.
                XSet(nameof(TimeAxis), ref _timeAxis, value, UndoRedoTimeAxis);
                if (!UIGlobals.PauseUpdates)
                {
                    DimensionsAcross = null; // this will switch it to time.
                }
            }
        }

        void UndoRedoTimeAxis(TimeAxis state)
        {
            _timeAxis = state;
        }

        [JsonIgnore]
        public bool AllowUserTextEdit
        {
            // Built-in groups keep their fixed names, so only other groups allow text editing.
            get { return !this.IsBuiltIn; }
        }
    }
}
