/*
 * Wraps one group model and builds a view model for each of its child models through
 * CreateViewModel, giving each child this group as Parent, so the view model tree has the same
 * shape as the model tree. Name, Selected, Visibility, Expanded and Foldable read and write the
 * model directly, and the weak watcher turns the model's own changes into PropertyChanged here.
 * Preview recalculation, equation icon visibility and model lookup go down through Children, group
 * by group. UltimateParentGroup and ParentKB go up through Parent instead.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using FenbeRo;
using UINext.Collections;
using UINext.Helpers;
using UINext.Services.VmServiceProvider;

namespace UINext.ViewModels
{
    /// <summary>
    /// View model of a group: a sheet when it sits on the board's root, a section inside another
    /// group otherwise. Its Children follow the model's Children both ways (ViewModelCollection).
    /// </summary>
    public class GroupNodeViewModel : NodeViewModel, IGroupNodeVmServiceProvider
    {
        /// <summary>
        /// The longest name a sheet (a group on the root) may have, as in Excel.
        /// </summary>
        private const int MaximumSheetNameLength = 31;
        /// <summary>
        /// Held in a field for the life of this view model; nothing reads it after construction.
        /// </summary>
        private readonly WeakPropertyWatcher<IGroupNode> _propertyWatcher;
        private bool _editingName;
        private bool _loadingEffectActivated;

        public GroupNodeViewModel(IGroupNode model, ViewModelBase parentViewModel)
        {
            Validator.Validate(model, nameof(model));
            Model = model;
            Parent = parentViewModel;
            // Each model child gets a new GroupNodeViewModel or EquationNodeViewModel whose Parent
            // is this group, and the second delegate maps a child view model back to its model.
            Children = new ViewModelCollection<NodeViewModel, INode>(model.Children, CreateViewModel, viewModel => viewModel.Node);
            // Model changes are raised under the same names here; Visible and Folded also change
            // the properties that show them.
            _propertyWatcher = new WeakPropertyWatcher<IGroupNode>(model, (m, p) => RaisePropertyChanged(p))
                .RegisterHandler(_ => _.Visible, _ => RaisePropertyChanged(nameof(Visibility)))
                .RegisterHandler(_ => _.Folded, _ => RaisePropertyChanged(nameof(Expanded)));
            // A plain click on the group clears the selection and selects only this group;
            // ToggleSelectionCommand flips the group's selection alone and leaves the rest as it
            // is.
            SelectGroupCommand = new RelayCommand(SelectOnlyThis);
            ToggleSelectionCommand = new RelayCommand(() => Selected = !Selected);
            ManageTableSheetCommand = new RelayCommand(ManageTableSheet);
        }

        public IGroupNode Model { get; set; }

        public override INode Node => Model;

        public ViewModelCollection<NodeViewModel, INode> Children { get; }

        public event EventHandler NameEditChanged;

        public ICommand SelectGroupCommand { get; }

        public ICommand ToggleSelectionCommand { get; }

        /// <summary>
        /// Chooses the dimensions across which this group's sheet is laid out as a table
        /// (ManageDimensionsForTable); "Time" lays it out over time again.
        /// </summary>
        public ICommand ManageTableSheetCommand { get; }

        public override string Name
        {
            get { return Model.Name; }
            set
            {
                // An unchanged name returns here, so the model is not written and no change is
                // raised.
                if (Model.Name == value) return;
                Model.Name = value;
                RaisePropertyChanged();
            }
        }

        public override bool Selected
        {
            get { return Model.Selected; }
            set { Model.Selected = value; }
        }

        public override Visibility Visibility
        {
            get { return Model.Visible ? Visibility.Visible : Visibility.Collapsed; }
            set { Model.Visible = value == Visibility.Visible; }
        }

        /// <summary>
        /// Only a group held directly by the board's root counts as a sheet; a section's parent is
        /// another group.
        /// </summary>
        public override bool IsTopLevelNode => Parent is KanBanViewModel;

        public bool Expanded
        {
            get { return !Model.Folded; }
            set
            {
                // Expanded is the opposite of Folded, so Folded equal to value means the group is
                // already in the state asked for. For example, value true with Folded false
                // returns here; value true with Folded true goes on and sets Folded to false.
                if (Model.Folded != value) return;
                Model.Folded = !value;
                RaisePropertyChanged();
            }
        }

        public bool Foldable
        {
            get { return Model.Foldable; }
            set { Model.Foldable = value; }
        }

        public bool IsBuiltIn => Model.IsBuiltIn;

        /// <summary>
        /// Built-in groups keep their place.
        /// </summary>
        public bool CanDrag => !Model.IsBuiltIn;

        public bool CantEditName => !Model.AllowUserTextEdit;

        public bool EditingName
        {
            get { return _editingName; }
            set
            {
                // Set returns false when the value does not change, so NameEditChanged is raised
                // only on a real change.
                if (!Set(ref _editingName, value)) return;
                NameEditChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Set by ActivateLoadingEffect: the children's containers then grow in from nothing.
        /// </summary>
        public bool LoadingEffectActivated
        {
            get { return _loadingEffectActivated; }
            set { Set(ref _loadingEffectActivated, value); }
        }

        public override GroupNodeViewModel UltimateParentGroup
        {
            get
            {
                // Starts at this group, so a sheet returns itself. A section two levels down
                // climbs twice and returns its sheet.
                var group = this;
                while (group.Parent is GroupNodeViewModel parent)
                {
                    group = parent;
                }
                return group;
            }
        }

        public INode GetGroupNode() => Model;

        public string GetGroupName() => Name;

        public void Set_NameOrEquationEditMode(bool nameEditEnabled)
        {
            EditingName = nameEditEnabled;
        }

        /// <summary>
        /// Drops the view models left without a model (placeholders of a move or drag).
        /// </summary>
        public void ClearEmptySpaces()
        {
            // ToList copies the empty entries first, because removing from Children while
            // enumerating it would break the enumeration.
            foreach (var empty in Children.Where(c => c.Node == null).ToList())
            {
                Children.Remove(empty);
            }
        }

        public void ActivateLoadingEffect(object parameter)
        {
            LoadingEffectActivated = true;
        }

        /// <summary>
        /// The board's root view model, found through the parents.
        /// </summary>
        public KanBanViewModel ParentKB()
        {
            ViewModelBase parent = Parent;
            while (parent is NodeViewModel node)
            {
                parent = node.Parent;
            }
            // When the chain of parents ends at something other than the board, such as a view
            // without a board, the board's shared instance is used.
            return parent as KanBanViewModel ?? KanBanViewModel.Instance;
        }

        /// <summary>
        /// A group that becomes a sheet can keep only MaximumSheetNameLength characters: the user
        /// may shorten the name (OK) or give up the move (Cancel).
        /// </summary>
        public MessageBoxResult TrySubstringName()
        {
            var name = Name;
            // Names of null or at most 31 characters pass with no question. A 40-character name
            // asks the user, and OK keeps its first 31 characters.
            if (name == null || name.Length <= MaximumSheetNameLength)
            {
                return MessageBoxResult.OK;
            }
            var shortName = name.Substring(0, MaximumSheetNameLength);
            var result = MessageBox.Show(
                $"A sheet name can have at most {MaximumSheetNameLength} characters. Rename '{name}' to '{shortName}'?",
                "Name too long", MessageBoxButton.OKCancel, MessageBoxImage.Question);
            if (result == MessageBoxResult.OK)
            {
                Name = shortName;
            }
            return result;
        }

        internal void OnPreviewRecalc()
        {
            // Groups pass the call down to their own children; equation nodes ask again for a
            // chart they showed. Other kinds of child are skipped.
            foreach (var child in Children)
            {
                (child as GroupNodeViewModel)?.OnPreviewRecalc();
                (child as EquationNodeViewModel)?.OnPreviewRecalc();
            }
        }

        internal override void OnToggleEquationIconsVisible(bool equationNodeIconsVisible)
        {
            foreach (var child in Children)
            {
                child.OnToggleEquationIconsVisible(equationNodeIconsVisible);
            }
        }

        public override ViewModelBase TryFindViewModel(object model)
        {
            if (ReferenceEquals(model, Model))
            {
                return this;
            }
            foreach (var child in Children)
            {
                // Searches depth-first, in the order of Children, and returns the first match.
                var found = child.TryFindViewModel(model);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }

        public override string ToString() => "GroupNodeViewModel " + Name;

        private NodeViewModel CreateViewModel(INode model)
        {
            if (model is IGroupNode group)
                return new GroupNodeViewModel(group, this);
            if (model is IEquationNode equation)
                return new EquationNodeViewModel(equation, this);
            // Only group and equation models can be shown; any other kind of node stops the
            // collection from being filled.
            throw new InvalidOperationException(string.Format("Unable to create view model for model: {0}.", model));
        }

        private void SelectOnlyThis()
        {
            // Without a project only this group's flag is set, and the rest of the selection
            // stays.
            Project?.Selection.DeselectAllItems(true);
            Selected = true;
        }

        private void ManageTableSheet()
        {
            // The dimension list comes from the project, so without one no dialog is shown.
            if (Project == null) return;
            using (var form = new MelviLio.ManageDimensionsForTable(Project.Dimensions, Model, false))
            {
                // OK applies the dimensions chosen in the dialog. No resets them to an empty
                // MMDimensions, the layout over time. Any other result leaves the model unchanged,
                // and the form is disposed in every case.
                switch (form.ShowDialog())
                {
                    case System.Windows.Forms.DialogResult.OK:
                        Model.DimensionsAcross = form.SelectedDimensions;
                        break;
                    case System.Windows.Forms.DialogResult.No:
                        Model.DimensionsAcross = new MMDimensions();
                        break;
                }
            }
        }
    }
}
