using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Drawing;
using System.Linq;
using System.Reflection;
using FenbeRo;
using Newtonsoft.Json;

namespace ModelMaker
{
    /// <summary>
    /// Base of every item on the model tree (variables, groups, the time item and report lines). It
    /// holds the name, the place in the tree (Parent project, Group), the links in and out, the
    /// display state (visible, selected, colours) and the undoable setters the items use.
    /// </summary>
    [Serializable]
    public abstract class Node : UndoableObject, INode
    {
        #region Colours

        public static readonly Brush NormalBrush = new SolidBrush(Color.White);
        public static readonly Brush InputBrush = new SolidBrush(Color.FromArgb(255, 255, 204));
        public static readonly Brush PlaceholderBrush = new SolidBrush(Color.FromArgb(255, 230, 230));
        public static readonly Brush SumOfAboveBrush = new SolidBrush(Color.FromArgb(221, 235, 247));
        public static readonly Brush LightGreyBrush = new SolidBrush(Color.LightGray);
        public static readonly Brush StandardTextBrush = new SolidBrush(Color.Black);

        #endregion

        protected string _name = "";
        private IProject _parent;
        private IGroupNode _group;
        private bool _visible = true;
        private bool _selected;
        private bool _isBeingCut;
        private string _toolTip = "";
        private object _font;
        private Brush _brush = NormalBrush;
        private Brush _textBrush = StandardTextBrush;
        private bool _allowIncomingLinks = true;
        private bool _allowOutgoingLinks = true;
        private bool _deletable = true;
        private ICollection<MMLink> _incomingLinks;
        private ICollection<MMLink> _outgoingLinks;

        protected Node()
        {
            Issues = new ObservableCollection<IIssue>();
            // The fields, not the (overridable) properties: a report line's properties read its item.
            hookLinks(ref _incomingLinks, new ObservableCollection<MMLink>(), incomingChanged);
            hookLinks(ref _outgoingLinks, new ObservableCollection<MMLink>(), outgoingChanged);
        }

        /// <summary>
        /// Copy constructor: name and display settings are copied; the copy has no project, no
        /// group and no links.
        /// </summary>
        protected Node(Node prototype) : this()
        {
            if (prototype == null) { throw new ArgumentNullException(nameof(prototype)); }
            _name = prototype._name;
            _visible = prototype._visible;
            _toolTip = prototype._toolTip;
            _font = prototype._font;
            _brush = prototype._brush;
            _textBrush = prototype._textBrush;
            _allowIncomingLinks = prototype._allowIncomingLinks;
            _allowOutgoingLinks = prototype._allowOutgoingLinks;
            _deletable = prototype._deletable;
        }

        #region Undoable setters

        /// <summary>
        /// Sets the field and raises PropertyChanged when the value differs; returns whether it
        /// changed. Nothing is recorded for undo.
        /// </summary>
        public bool XSet<T>(string name, ref T field, T value)
        {
            return Set(name, ref field, value);
        }

        /// <summary>
        /// As XSet, and records the change for undo: undoing calls undoRedoAction with the old
        /// value, redoing with the new one (or redoAction when given).
        /// </summary>
        public bool XSet<T>(string name, ref T field, T value, Action<T> undoRedoAction, Action<T> redoAction = null)
        {
            if (undoRedoAction == null) { return XSet(name, ref field, value); }
            return Set(name, ref field, value, undoRedoAction, redoAction);
        }

        #endregion

        #region Place in the project

        [JsonIgnore]
        public virtual IProject Parent
        {
            get { return _parent; }
            set { XSet(nameof(Parent), ref _parent, value); }
        }

        public virtual string Name
        {
            get { return _name; }
            set
            {
                string oldName = _name;
                if (XSet(nameof(Name), ref _name, value, UndoRedoName))
                {
                    OnNameChanged();
                    (Parent as Models.Project)?.NameIndexOnNodeRenamed(this, oldName, _name);
                }
            }
        }

        private void UndoRedoName(string state)
        {
            string oldName = _name;
            _name = state;
            OnNameChanged();
            (Parent as Models.Project)?.NameIndexOnNodeRenamed(this, oldName, _name);
        }

        protected virtual void OnNameChanged()
        {
        }

        /// <summary>
        /// The group this item sits in; null for a top-level item. Only the reference is set here:
        /// the groups' Children collections keep it (adding a node to a group's Children sets it).
        /// </summary>
        public IGroupNode Group
        {
            get { return _group; }
            set
            {
                if (XSet(nameof(Group), ref _group, value))
                {
                    OnGroupChanged();
                }
            }
        }

        internal virtual void OnGroupChanged()
        {
            RaisePropertyChanged(nameof(UltimateParentGroup));
            RaisePropertyChanged(nameof(IsTopLevelNode));
        }

        /// <summary>
        /// The top-level group above this item; a top-level group is its own.
        /// </summary>
        [JsonIgnore]
        public IGroupNode UltimateParentGroup
        {
            get
            {
                IGroupNode g = Group ?? this as IGroupNode;
                while (g != null && g.Group != null)
                {
                    g = g.Group;
                }
                return g;
            }
        }

        [JsonIgnore]
        public virtual bool IsTopLevelNode
        {
            get { return Group == null; }
        }

        public virtual void MoveToGroup(IGroupNode destinationGroup, int index)
        {
            if (destinationGroup == null) { throw new ArgumentNullException(nameof(destinationGroup)); }
            if (ReferenceEquals(destinationGroup, this) || (this is IGroupNode && destinationGroup.IsDescendantOf(this)))
            {
                throw new InvalidOperationException("Cannot move " + Name + " into itself.");
            }
            UndoManager.Instance.PushComposite("Move " + Name);
            try
            {
                removeFromCurrentPlace();
                index = Math.Max(0, Math.Min(index, destinationGroup.Children.Count));
                destinationGroup.Children.Insert(index, this);
            }
            finally
            {
                UndoManager.Instance.PopComposite();
            }
        }

        /// <summary>
        /// Places the item just below nodeAbove, or first when nodeAbove is null or not in the group.
        /// </summary>
        public virtual void MoveToGroup(IGroupNode destinationGroup, INode nodeAbove)
        {
            if (destinationGroup == null) { throw new ArgumentNullException(nameof(destinationGroup)); }
            if (ReferenceEquals(nodeAbove, this)) { return; }
            UndoManager.Instance.PushComposite("Move " + Name);
            try
            {
                removeFromCurrentPlace();
                int index = nodeAbove == null ? 0 : destinationGroup.Children.IndexOf(nodeAbove) + 1;
                MoveToGroup(destinationGroup, index);
            }
            finally
            {
                UndoManager.Instance.PopComposite();
            }
        }

        /// <summary>
        /// Places the item last in the group.
        /// </summary>
        public virtual void MoveToGroup(IGroupNode destinationGroup)
        {
            if (destinationGroup == null) { throw new ArgumentNullException(nameof(destinationGroup)); }
            if (ReferenceEquals(Group, destinationGroup) && destinationGroup.Children.Contains(this)) { return; }
            MoveToGroup(destinationGroup, int.MaxValue);
        }

        private void removeFromCurrentPlace()
        {
            if (Group != null)
            {
                Group.Children.Remove(this);
                Group = null;
            }
            else if (Parent?.TopLevelNodes != null && Parent.TopLevelNodes.Contains(this))
            {
                Parent.TopLevelNodes.Remove(this);
            }
        }

        public virtual IList<INode> GetAncestors()
        {
            var res = new List<INode>();
            var g = Group;
            while (g != null && !res.Contains(g))
            {
                res.Add(g);
                g = g.Group;
            }
            return res;
        }

        public virtual IList<INode> GetDescendants()
        {
            return new List<INode>();
        }

        public bool IsAncestorOf(INode node)
        {
            return node != null && node.IsDescendantOf(this);
        }

        public bool IsDescendantOf(INode node)
        {
            return node != null && GetAncestors().Contains(node);
        }

        [JsonIgnore]
        public int YPosition
        {
            get { return Group == null ? 0 : Group.Children.IndexOf(this); }
        }

        /// <summary>
        /// The place of the item among all the items under its top-level group, in tree order.
        /// </summary>
        [JsonIgnore]
        public int YPositionInUltimateParent
        {
            get
            {
                var top = UltimateParentGroup;
                if (top == null || ReferenceEquals(top, this)) { return 0; }
                return top.GetDescendants().IndexOf(this);
            }
        }

        #endregion

        #region Display

        public virtual bool Visible
        {
            get { return _visible; }
            set { XSet(nameof(Visible), ref _visible, value); }
        }

        [JsonIgnore]
        public virtual bool Selected
        {
            get { return _selected; }
            set
            {
                // The project's selection follows the item (Selection keeps the two in step).
                if (XSet(nameof(Selected), ref _selected, value) && Parent?.Selection != null)
                {
                    if (value) { Parent.Selection.Add(this); } else { Parent.Selection.Remove(this); }
                }
            }
        }

        [JsonIgnore]
        public bool IsBeingCut
        {
            get { return _isBeingCut; }
            set { XSet(nameof(IsBeingCut), ref _isBeingCut, value); }
        }

        [JsonIgnore]
        public virtual string ToolTip
        {
            get { return _toolTip; }
            set { XSet(nameof(ToolTip), ref _toolTip, value); }
        }

        [JsonIgnore]
        public object Font
        {
            get { return _font; }
            set { XSet(nameof(Font), ref _font, value); }
        }

        [JsonIgnore]
        public Brush Brush
        {
            get { return _brush; }
            set { XSet(nameof(Brush), ref _brush, value); }
        }

        [JsonIgnore]
        public Brush TextBrush
        {
            get { return _textBrush; }
            set { XSet(nameof(TextBrush), ref _textBrush, value); }
        }

        public virtual void UpdateColour()
        {
            UpdateColour(false);
        }

        public virtual void UpdateColour(bool markUnusedAsNormal)
        {
            TextBrush = StandardTextBrush;
            Brush = NormalBrush;
        }

        [JsonIgnore]
        public ObservableCollection<IIssue> Issues { get; set; }

        [JsonIgnore]
        public bool HasLiveIssue
        {
            get { return Issues != null && Issues.Any(i => !i.Resolved); }
        }

        public virtual bool Deletable
        {
            get { return _deletable; }
            set { XSet(nameof(Deletable), ref _deletable, value); }
        }

        /// <summary>
        /// A copy made through the item type's copy constructor (or a deep copy where it has none).
        /// With keepGroup the copy refers to the same group, without being added to it.
        /// </summary>
        public INode Clone(bool keepGroup)
        {
            var ctor = GetType().GetConstructor(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new[] { GetType() }, null);
            INode copy = ctor != null ? (INode)ctor.Invoke(new object[] { this }) : ObjectCloner.Clone((INode)this, false);
            if (keepGroup && copy is Node n)
            {
                n._group = _group;
            }
            return copy;
        }

        #endregion

        #region Links

        public bool AllowIncomingLinks
        {
            get { return _allowIncomingLinks; }
            set { XSet(nameof(AllowIncomingLinks), ref _allowIncomingLinks, value); }
        }

        public bool AllowOutgoingLinks
        {
            get { return _allowOutgoingLinks; }
            set { XSet(nameof(AllowOutgoingLinks), ref _allowOutgoingLinks, value); }
        }

        /// <summary>Links that end at this item. Rebuilt from the formulas after loading.</summary>
        [JsonIgnore]
        public virtual ICollection<MMLink> IncomingLinks
        {
            get { return _incomingLinks; }
            set { hookLinks(ref _incomingLinks, value, incomingChanged); }
        }

        /// <summary>Links that start at this item.</summary>
        [JsonIgnore]
        public virtual ICollection<MMLink> OutgoingLinks
        {
            get { return _outgoingLinks; }
            set { hookLinks(ref _outgoingLinks, value, outgoingChanged); }
        }

        private static void hookLinks(ref ICollection<MMLink> field, ICollection<MMLink> value, NotifyCollectionChangedEventHandler handler)
        {
            if (field is INotifyCollectionChanged oldList) { oldList.CollectionChanged -= handler; }
            field = value;
            if (field is INotifyCollectionChanged newList) { newList.CollectionChanged += handler; }
        }

        private void incomingChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            OnIncomingLinksCollectionChanged();
        }

        private void outgoingChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            OnOutgoingLinksCollectionChanged();
        }

        protected virtual void OnIncomingLinksCollectionChanged()
        {
            RaisePropertyChanged(nameof(IncomingLinks));
        }

        protected virtual void OnOutgoingLinksCollectionChanged()
        {
            RaisePropertyChanged(nameof(OutgoingLinks));
        }

        public virtual IEnumerable<IMMLink> GetAllIncomingLinks()
        {
            return IncomingLinks == null ? Enumerable.Empty<IMMLink>() : IncomingLinks.Cast<IMMLink>();
        }

        public virtual IEnumerable<IMMLink> GetAllOutgoingLinks()
        {
            return OutgoingLinks == null ? Enumerable.Empty<IMMLink>() : OutgoingLinks.Cast<IMMLink>();
        }

        /// <summary>A copy of the links in and out, so a caller may unlink while going through them.</summary>
        public IEnumerable<IMMLink> GetAllLinks()
        {
            return GetAllIncomingLinks().Concat(GetAllOutgoingLinks()).ToList();
        }

        /// <summary>
        /// Unlinks every link in and out, which also takes each from the node at its other end.
        /// </summary>
        public void ClearAllLinks()
        {
            foreach (var link in GetAllLinks().ToList())
            {
                link.Unlink();
            }
        }

        /// <summary>
        /// Restores references to other items after loading; items that hold none keep this.
        /// </summary>
        public virtual void RestoreLinks()
        {
        }

        #endregion

        public virtual string OpeningBalanceFlagAppliedName
        {
            get { return ""; }
        }
    }
}
