/*
 * Wraps an equation node view model as a node in a dependency diagram. It holds collections of
 * precedent and dependent neighbour nodes, an antecedent node, and separate expand/collapse state
 * for each side. Any change to a neighbour collection, the antecedent or a can-expand flag leads
 * to UpdateObjectState. UpdateObjectState recomputes whether each side can be expanded and
 * rebuilds both fold-button tool tips from resource format strings. The toggle commands flip the
 * expanded flags, whose setters raise MvvmLight property-change notifications and then the
 * matching expanded or collapsed event.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using FenbeRo;
using UINext;
using UINext.Helpers;
using UINext.ViewModels;
using Validator = UINext.Helpers.Validator;

namespace UINext.ViewModels
{
    /// <summary>
    /// Equation node view model created by each diagram node from the model of the node it wraps,
    /// with the diagram node as its parent.
    /// </summary>
    public class EquationNodeViewModelShowSumOfAbove : EquationNodeViewModel
    {
        /// <summary>
        /// The base constructor gets only the model and parent, so the main window view model is
        /// assigned here afterwards.
        /// </summary>
        internal EquationNodeViewModelShowSumOfAbove(IEquationNode model, ViewModelBase parentViewModel, MainWindowViewModel mainWindowViewModel) : base(model, parentViewModel)
        {
            this.MainWindowViewModel = mainWindowViewModel;
        }
        /// <summary>
        /// Always Visible; there is no state that could hide it.
        /// </summary>
        public System.Windows.Visibility Visibility
        {
            get
            {
                return System.Windows.Visibility.Visible;
            }
        }
    }

    /// <summary>
    /// Diagram node view model.
    /// </summary>
    public sealed class DiagramEquationNodeViewModel : ViewModelBase, IDisposable
    {
        /// <summary>
        /// Caps how many neighbour names a fold tool tip lists; with 5 neighbours, 3 names are
        /// shown, followed by "...+2...".
        /// </summary>
        private const int MaximumNumberOfEquationNamesForToolTips = 3;
        /// <summary>
        /// Set to true by the constructor; nothing in this class clears it, so whoever lays out the
        /// diagram must reset it.
        /// </summary>
        private bool _awaitingFirstLayout;
        private readonly EquationNodeViewModelShowSumOfAbove _underlyingEquationNodeViewModel;
        /// <summary>
        /// Compared by reference with a lone precedent or dependent; when that lone neighbour is
        /// the antecedent, its side cannot be expanded.
        /// </summary>
        private DiagramEquationNodeViewModel _antecedentNode;
        private readonly ObservableCollection<DiagramEquationNodeViewModel> _precedentNodes;
        private readonly ObservableCollection<DiagramEquationNodeViewModel> _dependentNodes;
        private bool _canPrecedentsBeExpanded;
        private bool _canDependentsBeExpanded;
        private bool _arePrecedentsExpanded;
        private bool _areDependentsExpanded;
        private bool _isFilteredOut;
        private string _foldPrecedentsToggleButtonToolTip;
        private string _foldDependentsToggleButtonToolTip;
        private bool _disposed;

        /// <summary>
        /// Toggles dependents expanded command.
        /// </summary>
        public ICommand ToggleDependentsExpandedCommand { get; }

        /// <summary>
        /// Toggles precedents expanded command.
        /// </summary>
        public ICommand TogglePrecedentsExpandedCommand { get; }

        /// <summary>
        /// Collapsing is always allowed, but expanding happens only when CanDependentsBeExpanded is
        /// true; otherwise the command does nothing.
        /// </summary>
        private void OnToggleDependentsExpandedCommand()
        {
            if (AreDependentsExpanded)
            {
                AreDependentsExpanded = false;
                return;
            }

            if (!AreDependentsExpanded && CanDependentsBeExpanded)
            {
                AreDependentsExpanded = true;
            }
        }

        /// <summary>
        /// Same rule as the dependents toggle: an expanded side always collapses, a collapsed side
        /// expands only when CanPrecedentsBeExpanded is true.
        /// </summary>
        private void OnTogglePrecedentsExpandedCommand()
        {
            if (ArePrecedentsExpanded)
            {
                ArePrecedentsExpanded = false;
                return;
            }

            if (!ArePrecedentsExpanded && CanPrecedentsBeExpanded)
            {
                ArePrecedentsExpanded = true;
            }
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public DiagramEquationNodeViewModel(EquationNodeViewModel underlyingEquationNodeViewModel)
        {
            Validator.Validate(underlyingEquationNodeViewModel, "underlyingEquationNodeViewModel");
            _disposed = false;
            // The argument itself is not kept, so UnderlyingEquationNodeViewModel returns this new
            // wrapper built from the argument's model, not the instance that was passed in.
            _underlyingEquationNodeViewModel = new EquationNodeViewModelShowSumOfAbove(underlyingEquationNodeViewModel.Model, this, underlyingEquationNodeViewModel.MainWindowViewModel);
            // The field is already null, so the setter returns early. That matters because
            // UpdateObjectState would read the collections, which are not created yet.
            AntecedentNode = null;
            _precedentNodes = new ObservableCollection<DiagramEquationNodeViewModel>();
            // Each collection change refreshes HasPrecedents and reruns UpdateObjectState, so the
            // can-expand flags and tool tips follow the collection.
            _precedentNodes.CollectionChanged += PrecedentNodes_OnCollectionChanged;
            _dependentNodes = new ObservableCollection<DiagramEquationNodeViewModel>();
            _dependentNodes.CollectionChanged += DependentNodes_OnCollectionChanged;
            // Both flags already hold false, so these setters return early and raise no expanded
            // or collapsed events during construction.
            ArePrecedentsExpanded = false;
            AreDependentsExpanded = false;
            AwaitingFirstLayout = true;
            IsFilteredOut = false;
            TogglePrecedentsExpandedCommand = new RelayCommand(OnTogglePrecedentsExpandedCommand);
            ToggleDependentsExpandedCommand = new RelayCommand(OnToggleDependentsExpandedCommand);
            // Runs once the collections exist, so both tool tips are filled in. With empty
            // collections they come from the input/placeholder and report-line-item/no-dependents
            // resources.
            UpdateObjectState();
        }

        /// <summary>
        /// Destructor.
        /// </summary>
        ~DiagramEquationNodeViewModel()
        {
            // With disposing false, only _disposed is set; the collections and their handlers are
            // left untouched.
            Dispose(disposing: false);
        }

        /// <summary>
        /// Represents the method that will handle the DependentsCollapsed event.
        /// </summary>
        public event EventHandler DependentsCollapsed;

        /// <summary>
        /// Represents the method that will handle the DependentsExpanded event.
        /// </summary>
        public event EventHandler DependentsExpanded;

        /// <summary>
        /// Represents the method that will handle the IsFilteredOutChanged event.
        /// </summary>
        public event EventHandler IsFilteredOutChanged;

        /// <summary>
        /// Represents the method that will handle the PrecedentsCollapsed event.
        /// </summary>
        public event EventHandler PrecedentsCollapsed;

        /// <summary>
        /// Represents the method that will handle the PrecedentsExpanded event.
        /// </summary>
        public event EventHandler PrecedentsExpanded;

        /// <summary>
        /// Antecedent node.
        /// </summary>
        public DiagramEquationNodeViewModel AntecedentNode
        {
            get
            {
                return _antecedentNode;
            }

            set
            {
                // Reference comparison; assigning the same node again skips both the notification
                // and UpdateObjectState.
                if (AntecedentNode == value)
                {
                    return;
                }

                Set(() => AntecedentNode, ref _antecedentNode, value);
                // The antecedent changes the outcome whenever a side has exactly one neighbour, so
                // the flags and tool tips are recomputed.
                UpdateObjectState();
            }
        }

        /// <summary>
        /// Gets a value that indicates whether the nodes in the DependentNodes list are expanded.
        /// </summary>
        public bool AreDependentsExpanded
        {
            get
            {
                return _areDependentsExpanded;
            }

            set
            {
                if (AreDependentsExpanded == value)
                {
                    return;
                }

                // Because equal values already returned, wasExpanded being true means the side is
                // now collapsed, and the collapsed event is raised instead of the expanded one.
                bool wasExpanded = AreDependentsExpanded;
                Set(() => AreDependentsExpanded, ref _areDependentsExpanded, value);
                // Runs before the event, so handlers already see the recomputed flags and tool
                // tips.
                UpdateObjectState();

                if (wasExpanded)
                {
                    OnDependentsCollapsed(EventArgs.Empty);
                    return;
                }

                OnDependentsExpanded(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Gets a value that indicates whether the nodes in the PrecedentNodes list are expanded.
        /// </summary>
        public bool ArePrecedentsExpanded
        {
            get
            {
                return _arePrecedentsExpanded;
            }

            set
            {
                if (ArePrecedentsExpanded == value)
                {
                    return;
                }

                // Same sequence as AreDependentsExpanded: capture the old value, store and notify,
                // recompute state, then raise the collapsed or expanded event.
                bool wasExpanded = ArePrecedentsExpanded;
                Set(() => ArePrecedentsExpanded, ref _arePrecedentsExpanded, value);
                UpdateObjectState();

                if (wasExpanded)
                {
                    OnPrecedentsCollapsed(EventArgs.Empty);
                    return;
                }

                OnPrecedentsExpanded(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Gets or sets a value that indicates whether the instance is waiting to be laid out for the first time.
        /// </summary>
        public bool AwaitingFirstLayout
        {
            get
            {
                return _awaitingFirstLayout;
            }

            set
            {
                if (AwaitingFirstLayout == value)
                {
                    return;
                }

                // Only stores the value and notifies bindings; nothing else depends on it here.
                Set(() => AwaitingFirstLayout, ref _awaitingFirstLayout, value);
            }
        }

        /// <summary>
        /// Gets a value that indicates whether the nodes in the DependentNodes list can be expanded.
        /// </summary>
        public bool CanDependentsBeExpanded
        {
            get
            {
                return _canDependentsBeExpanded;
            }

            private set
            {
                if (CanDependentsBeExpanded == value)
                {
                    return;
                }

                // This setter is called from UpdateObjectState and calls it again. The inner pass
                // computes the same values, hits the equality check and stops, so the recursion is
                // one level deep.
                Set(() => CanDependentsBeExpanded, ref _canDependentsBeExpanded, value);
                // A flag turning false does not collapse a side that is already expanded;
                // AreDependentsExpanded keeps its value.
                UpdateObjectState();
            }
        }

        /// <summary>
        /// Gets a value that indicates whether the nodes in the PrecedentNodes list can be expanded.
        /// </summary>
        public bool CanPrecedentsBeExpanded
        {
            get
            {
                return _canPrecedentsBeExpanded;
            }

            private set
            {
                if (CanPrecedentsBeExpanded == value)
                {
                    return;
                }

                Set(() => CanPrecedentsBeExpanded, ref _canPrecedentsBeExpanded, value);
                UpdateObjectState();
            }
        }

        /// <summary>
        /// Gets a collection that holds nodes that depend on this node.
        /// </summary>
        public ObservableCollection<DiagramEquationNodeViewModel> DependentNodes
        {
            get
            {
                return _dependentNodes;
            }
        }

        /// <summary>
        /// Gets the tool tip to use for the fold dependents toggle button.
        /// </summary>
        public string FoldDependentsToggleButtonToolTip
        {
            get
            {
                return _foldDependentsToggleButtonToolTip;
            }

            private set
            {
                Validator.Validate(value, "value");
                Set(() => FoldDependentsToggleButtonToolTip, ref _foldDependentsToggleButtonToolTip, value);
            }
        }

        /// <summary>
        /// Gets the tool tip to use for the fold precedents toggle button.
        /// </summary>
        public string FoldPrecedentsToggleButtonToolTip
        {
            get
            {
                return _foldPrecedentsToggleButtonToolTip;
            }

            private set
            {
                Validator.Validate(value, "value");
                Set(() => FoldPrecedentsToggleButtonToolTip, ref _foldPrecedentsToggleButtonToolTip, value);
            }
        }

        /// <summary>
        /// Gets a value that indicates whether DependentNodes has any items.
        /// </summary>
        public bool HasDependents
        {
            // Computed on each read; bindings learn of changes only through the notification
            // raised in DependentNodes_OnCollectionChanged.
            get
            {
                return DependentNodes.Any();
            }
        }

        /// <summary>
        /// Gets a value that indicates whether PrecedentNodes has any items.
        /// </summary>
        public bool HasPrecedents
        {
            get
            {
                return PrecedentNodes.Any();
            }
        }

        /// <summary>
        /// Gets or sets a value that indicates whether the node is filtered out of the diagram.
        /// </summary>
        public bool IsFilteredOut
        {
            get
            {
                return _isFilteredOut;
            }

            set
            {
                if (IsFilteredOut == value)
                {
                    return;
                }

                Set(() => IsFilteredOut, ref _isFilteredOut, value);
                // Raised after the property-change notification, so handlers read the new value.
                OnIsFilteredOutChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Gets a collection that holds nodes that this node depends upon.
        /// </summary>
        public ObservableCollection<DiagramEquationNodeViewModel> PrecedentNodes
        {
            get
            {
                return _precedentNodes;
            }
        }

        /// <summary>
        /// Gets the underlying equation node view model.
        /// </summary>
        public EquationNodeViewModel UnderlyingEquationNodeViewModel
        {
            // Exposes the wrapper created in the constructor under its base type.
            get
            {
                return _underlyingEquationNodeViewModel;
            }
        }

        /// <summary>
        /// Chooses the tool tip for one side in this order: empty side, single neighbour that is
        /// the antecedent, or a list of neighbour names.
        /// </summary>
        private string BuildFoldToggleButtonToolTip(ReferenceType referenceType)
        {
            // Other ReferenceType values are rejected with an ArgumentException.
            if (referenceType != ReferenceType.Precedent && referenceType != ReferenceType.Dependent)
            {
                throw new ArgumentException();
            }

            IList<DiagramEquationNodeViewModel> nodes;

            if (referenceType == ReferenceType.Precedent)
            {
                nodes = PrecedentNodes;
            }
            else
            {
                nodes = DependentNodes;
            }
            
            // With no neighbours, precedents use the input or placeholder text depending on the
            // model, and dependents use the report-line-item or no-dependents text.
            if (nodes.Count == 0)
            {
                if (referenceType == ReferenceType.Precedent)
                {
                    if (UnderlyingEquationNodeViewModel.Model.IsInput)
                    {
                        return Properties.Resources.DiagramFoldPrecedentsToggleButtonForInputToolTip;
                    }

                    return Properties.Resources.DiagramFoldPrecedentsToggleButtonForPlaceholderToolTip;
                }

                if (UnderlyingEquationNodeViewModel.Model.IsReportLineItem)
                {
                    return Properties.Resources.DiagramFoldDependentsToggleButtonForReportLineItemToolTip;
                }

                return Properties.Resources.DiagramFoldDependentsToggleButtonNoDependentsToolTip;
            }

            // Only a lone neighbour that is the antecedent gets this text, which names the
            // antecedent. A lone neighbour that is a different node falls through to the listed
            // form.
            if (nodes.Count == 1 && nodes[0] == AntecedentNode)
            {
                if (referenceType == ReferenceType.Precedent)
                {
                    return string.Format(Properties.Resources.DiagramFoldPrecedentsToggleButtonOnlyAntecedentToolTip, AntecedentNode.UnderlyingEquationNodeViewModel.Name);
                }

                return string.Format(Properties.Resources.DiagramFoldDependentsToggleButtonOnlyAntecedentToolTip, AntecedentNode.UnderlyingEquationNodeViewModel.Name);
            }

            if (referenceType == ReferenceType.Precedent)
            {
                return BuildFoldToggleButtonToolTip(Properties.Resources.DiagramFoldPrecedentsToggleButtonToolTip, nodes, MaximumNumberOfEquationNamesForToolTips);
            }

            return BuildFoldToggleButtonToolTip(Properties.Resources.DiagramFoldDependentsToggleButtonToolTip, nodes, MaximumNumberOfEquationNamesForToolTips);
        }

        /// <summary>
        /// Joins up to maximumNumberOfEquationNames names, each prefixed with a space, and fills
        /// the result into the single placeholder of formatString.
        /// </summary>
        private string BuildFoldToggleButtonToolTip(string formatString, IList<DiagramEquationNodeViewModel> nodes, int maximumNumberOfEquationNames)
        {
            Validator.Validate(formatString, "formatString");
            Validator.Validate<DiagramEquationNodeViewModel>(nodes, "nodes");
            // The cap must be at least 1.
            Validator.Validate(maximumNumberOfEquationNames, 1, int.MaxValue, "maximumNumberOfEquationNames");
            var stringBuilder = new StringBuilder();
            // Example: 5 nodes and a cap of 3 give maximum 3, producing " A", " B" and " C" on
            // separate lines, then a line " ...+2...". Two nodes give " A" and " B" with no
            // suffix.
            int maximum = Math.Min(maximumNumberOfEquationNames, nodes.Count);

            for (int index = 0; index < maximum; index++)
            {
                // A newline is added after every name except the last one listed, so the text does
                // not end with a blank line.
                stringBuilder.AppendFormat(" {0}{1}", nodes[index].UnderlyingEquationNodeViewModel.Name, index < maximum - 1 ? Environment.NewLine : string.Empty);
            }

            if (nodes.Count > maximumNumberOfEquationNames)
            {
                stringBuilder.AppendFormat("{0} ...+{1}...", Environment.NewLine, nodes.Count - maximumNumberOfEquationNames);
            }

            // The assembled names take the place of {0}, formatted with the current UI culture.
            return string.Format(CultureInfo.CurrentUICulture, formatString, stringBuilder.ToString());
        }

        private void DependentNodes_OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // HasDependents has no backing field, so its change must be announced here by name.
            RaisePropertyChanged("HasDependents");
            UpdateObjectState();
        }

        /// <summary>
        /// Disposes of the instance and any resources it is holding.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Repeated calls do nothing after the first. Only an explicit Dispose detaches the
        /// collection handlers; events and neighbour nodes are left as they are.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    PrecedentNodes.CollectionChanged -= PrecedentNodes_OnCollectionChanged;
                    DependentNodes.CollectionChanged -= DependentNodes_OnCollectionChanged;
                }

                _disposed = true;
            }
        }

        /// <summary>
        /// Each raiser validates the arguments and invokes the event only when it has subscribers,
        /// with this node as sender. The other raisers below follow the same pattern.
        /// </summary>
        private void OnDependentsCollapsed(EventArgs e)
        {
            Validator.Validate(e, "e");
            DependentsCollapsed?.Invoke(this, e);
        }

        private void OnDependentsExpanded(EventArgs e)
        {
            Validator.Validate(e, "e");
            DependentsExpanded?.Invoke(this, e);
        }

        private void OnIsFilteredOutChanged(EventArgs e)
        {
            Validator.Validate(e, "e");
            IsFilteredOutChanged?.Invoke(this, e);
        }

        private void OnPrecedentsCollapsed(EventArgs e)
        {
            Validator.Validate(e, "e");
            PrecedentsCollapsed?.Invoke(this, e);
        }

        private void OnPrecedentsExpanded(EventArgs e)
        {
            Validator.Validate(e, "e");
            PrecedentsExpanded?.Invoke(this, e);
        }

        private void PrecedentNodes_OnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            RaisePropertyChanged("HasPrecedents");
            UpdateObjectState();
        }

        /// <summary>
        /// A side is expandable when it has two or more neighbours, or exactly one that is not the
        /// antecedent. Example: precedents [A] with antecedent A give false, while [A, B] give
        /// true.
        /// </summary>
        private void UpdateObjectState()
        {
            if (PrecedentNodes.Count == 0)
            {
                CanPrecedentsBeExpanded = false;
            }
            else if (PrecedentNodes.Count == 1)
            {
                CanPrecedentsBeExpanded = PrecedentNodes[0] != AntecedentNode;
            }
            else
            {
                CanPrecedentsBeExpanded = true;
            }

            if (DependentNodes.Count == 0)
            {
                CanDependentsBeExpanded = false;
            }
            else if (DependentNodes.Count == 1)
            {
                CanDependentsBeExpanded = DependentNodes[0] != AntecedentNode;
            }
            else
            {
                CanDependentsBeExpanded = true;
            }

            // The tool tips are rebuilt on every call, even when no flag changed, because the
            // listed names depend on the collections' contents.
            FoldPrecedentsToggleButtonToolTip = BuildFoldToggleButtonToolTip(ReferenceType.Precedent);
            FoldDependentsToggleButtonToolTip = BuildFoldToggleButtonToolTip(ReferenceType.Dependent);
        }
    }
}
