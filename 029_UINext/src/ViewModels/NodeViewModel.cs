/*
 * Abstract base for nodes in the KanBan tree, holding bindable state shared by equation and group
 * views: name, opacity, focus, highlight, read-only flag and push and grow directions. Subclasses
 * supply the model node, visibility, selection, the top-most group and the view-model lookup. The
 * Parent link ties view models into the tree, and GetAncestors walks it upward through groups.
 * GetRootNode and Project go through the model node instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using GalaSoft.MvvmLight;
using FenbeRo;
using UINext.Services;

namespace UINext.ViewModels
{
    public abstract class NodeViewModel : BoundingViewModel, Services.VmServiceProvider.INodeVmServiceProvider, IViewModelFinder, IDisposable
    {
        private double opacity = 1;
        private string name = "New item";
        private ViewModelBase parent;
        /// <summary>
        /// Three-valued; it starts as false.
        /// </summary>
        private bool? isFocused = false;
        private bool isReadOnly;
        private int _pushDirection;
        private int _oldPushDirection;
        private int growDirection;
        private bool highlighted;

        public abstract INode Node { get; }

        public abstract Visibility Visibility { get; set; }

        public INode GetRootNode()
        {
            // The last ancestor of the model node is taken as the root. The result is null when
            // the ancestor list is null or empty.
            var ancestors = Node.GetAncestors();
            if (ancestors == null) return null;
            return ancestors.LastOrDefault();
        }

        public INode GetNode()
        {
            return Node;
        }

        public string GetName()
        {
            return Name;
        }

        public IEnumerable<GroupNodeViewModel> GetAncestors()
        {
            var ancestors = new List<GroupNodeViewModel>();

            // Walks up while the parent is a group, nearest first. An equation in group B inside
            // top-level group A yields [B, A]; the KanBan root ends the walk.
            var parentGroupNode = Parent as GroupNodeViewModel;
            if (parentGroupNode != null)
            {
                ancestors.Add(parentGroupNode);
                ancestors.AddRange(parentGroupNode.GetAncestors());

            }

            return ancestors;
        }

        public abstract GroupNodeViewModel UltimateParentGroup
        {
            get;
        }

        public virtual ViewModelBase Parent
        {
            get { return parent; }
            set
            {
                Set(ref parent, value);
                // MaxNameLength depends on Parent, so it is raised again on every parent change.
                RaisePropertyChanged("MaxNameLength");
            }
        }

        public int MaxNameLength
        {
            get
            {
                // Nodes directly under the KanBan root are limited to 31 characters; elsewhere the
                // length is unlimited.
                return Parent is KanBanViewModel ? 31 : int.MaxValue;
            }
        }

        public double Opacity
        {
            get { return opacity; }
            set { Set(ref opacity, value); }
        }

        public IProject Project
        {
            get
            {
                // Null when there is no model node.
                return Node?.Parent;
            }
        }

        public virtual string Name
        {
            get { return name; }
            set { Set(ref name, value); }
        }

        public virtual bool IsReadOnly
        {
            get { return isReadOnly; }
            set { Set(ref isReadOnly, value); }
        }

        public int OldPushDirection
        {
            get { return _oldPushDirection; }
            set { Set(ref _oldPushDirection, value); }
        }

        public int PushDirection
        {
            get { return _pushDirection; }
            set
            {
                // The previous value is saved first, so OldPushDirection holds the value from
                // before the latest assignment, even when the new value is the same.
                OldPushDirection = _pushDirection;
                Set(ref _pushDirection, value);
            }
        }

        public int GrowDirection
        {
            get { return growDirection; }
            set { Set(ref growDirection, value); }
        }

        /// <summary>
        /// False unless a subclass overrides it.
        /// </summary>
        public virtual bool IsTopLevelNode { get { return false; } }

        public virtual bool Highlighted
        {
            get { return highlighted; }
            set { Set(ref highlighted, value, false); }
        }

        public virtual bool? IsFocused
        {
            get { return isFocused; }
            set { Set(ref isFocused, value); }
        }

        public override string ToString()
        {
            return "NodeViewModel";
        }
        public void Dispose()
        {

        }
        internal virtual void OnToggleEquationIconsVisible(bool equationNodeIconsVisible){}

        public abstract GalaSoft.MvvmLight.ViewModelBase TryFindViewModel(Object model);

        public abstract bool Selected
        {
            get;
            set;
        }
    }
}
