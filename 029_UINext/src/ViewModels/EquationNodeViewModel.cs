using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using FenbeRo;
using UINext.Helpers;
using UINext.Services.VmServiceProvider;

namespace UINext.ViewModels
{
    /// <summary>
    /// View model of one equation node (an item with a formula) on the board, in the focus view,
    /// the diagram and the reports. Parent is its group's view model, or the view that shows it
    /// on its own; the main window's view model is found through the parents.
    /// </summary>
    public class EquationNodeViewModel : NodeViewModel, IEquationNodeVmServiceProvider
    {
        private readonly WeakPropertyWatcher<IEquationNode> _propertyWatcher;
        private MainWindowViewModel _mainWindowViewModel;
        private IEquationNode _centeredModel;
        private EquationNodeDimensionsViewModel _dimensions;
        private double _width;
        private bool _editingName;
        private bool _showDimensionsPopup;
        private bool _equationIconsVisible = true;
        private bool _chartShown;

        public EquationNodeViewModel(IEquationNode model, ViewModelBase parentViewModel)
        {
            Validator.Validate(model, nameof(model));
            Model = model;
            Parent = parentViewModel;
            // Model changes are raised under the same names here; a few also change the
            // properties built from them.
            _propertyWatcher = new WeakPropertyWatcher<IEquationNode>(model, (m, p) => RaisePropertyChanged(p))
                .RegisterHandler(_ => _.Visible, _ => RaisePropertyChanged(nameof(Visibility)))
                .RegisterHandler(_ => _.UltimateParentGroup, _ => RaisePropertyChanged(nameof(RootGroupName)));
            ClickCommand = new RelayCommand<object>(_ => SelectOnlyThis());
            ControlClickCommand = new RelayCommand<object>(_ => Selected = !Selected);
            ShiftClickCommand = new RelayCommand<object>(_ => SelectRangeToThis());
            ShowChartCommand = new RelayCommand(ShowChart);
            CloseDimensionsCmd = new RelayCommand(() => ShowDimensionsPopup = false);
        }

        public IEquationNode Model { get; }

        public override INode Node => Model;

        /// <summary>
        /// Taken from the parents unless set (the diagram sets it on the copies it makes).
        /// </summary>
        public MainWindowViewModel MainWindowViewModel
        {
            get { return _mainWindowViewModel ?? FindMainWindowViewModel(); }
            set { _mainWindowViewModel = value; }
        }

        /// <summary>
        /// Plain click: this node becomes the whole selection.
        /// </summary>
        public ICommand ClickCommand { get; }

        /// <summary>
        /// Ctrl+click: adds this node to the selection or takes it out.
        /// </summary>
        public ICommand ControlClickCommand { get; }

        /// <summary>
        /// Shift+click: selects the nodes of this group from the last selected one to this one.
        /// </summary>
        public ICommand ShiftClickCommand { get; }

        public ICommand ShowChartCommand { get; }

        public ICommand CloseDimensionsCmd { get; }

        /// <summary>
        /// The main window's command that applies the flag named by its parameter.
        /// </summary>
        public ICommand SetFlagCommand => MainWindowViewModel?.SetFlagCommand;

        public EquationNodeDimensionsViewModel Dimensions
        {
            get { return _dimensions ?? (_dimensions = new EquationNodeDimensionsViewModel(this)); }
            set { Set(ref _dimensions, value); }
        }

        public bool ShowDimensionsPopup
        {
            get { return _showDimensionsPopup; }
            set { Set(ref _showDimensionsPopup, value); }
        }

        public bool EditingName
        {
            get { return _editingName; }
            set { Set(ref _editingName, value); }
        }

        public bool EquationIconsVisible
        {
            get { return _equationIconsVisible; }
            set { Set(ref _equationIconsVisible, value); }
        }

        /// <summary>
        /// The model of the node that a focus view centres on this box.
        /// </summary>
        public IEquationNode CenteredModel
        {
            get { return _centeredModel; }
            set { Set(ref _centeredModel, value); }
        }

        public double Width
        {
            get { return _width; }
            set { Set(ref _width, value); }
        }

        /// <summary>
        /// The name of the sheet the node sits on; nodes outside every group are "Unallocated".
        /// </summary>
        public string RootGroupName => Model.UltimateParentGroup?.Name ?? "Unallocated";

        public override string Name
        {
            get { return Model.Name; }
            set
            {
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

        public override GroupNodeViewModel UltimateParentGroup
        {
            get
            {
                GroupNodeViewModel group = null;
                for (var parent = Parent as GroupNodeViewModel; parent != null; parent = parent.Parent as GroupNodeViewModel)
                {
                    group = parent;
                }
                return group;
            }
        }

        public bool HasVerticalCounterflows => Model.VerticalCounterflows?.Any() == true;

        public bool HasHorizontalCounterflows => Model.HorizontalCounterflows?.Any() == true;

        public bool HasCounterflows => HasVerticalCounterflows || HasHorizontalCounterflows;

        /// <summary>
        /// Names the items whose links run against the flow into this one; empty without any.
        /// </summary>
        public string CounterflowTooltip
        {
            get
            {
                var lines = new List<string>();
                if (HasVerticalCounterflows)
                    lines.Add("Uses items below it or in other groups: " + string.Join(", ", Model.VerticalCounterflows.Select(n => n.Name)));
                if (HasHorizontalCounterflows)
                    lines.Add("Used by items to its left: " + string.Join(", ", Model.HorizontalCounterflows.Select(n => n.Name)));
                return string.Join(Environment.NewLine, lines);
            }
        }

        public IEquationNode GetModel() => Model;

        public void KanBan_SetNameOrEquationEditMode(bool nameEditEnabled)
        {
            EditingName = nameEditEnabled;
        }

        public override ViewModelBase TryFindViewModel(object model)
        {
            return ReferenceEquals(model, Model) ? this : null;
        }

        internal override void OnToggleEquationIconsVisible(bool equationNodeIconsVisible)
        {
            EquationIconsVisible = equationNodeIconsVisible;
        }

        /// <summary>
        /// After the preview workbook has recalculated, a chart this node showed is asked for
        /// again, so that it shows the new values.
        /// </summary>
        internal void OnPreviewRecalc()
        {
            if (_chartShown)
            {
                Model.RaiseShowChartRequest();
            }
        }

        /// <summary>The node's chart is no longer shown again after each recalculation.</summary>
        internal void UnpinChart() => _chartShown = false;

        public override string ToString() => "EquationNodeViewModel " + Name;

        private void ShowChart()
        {
            _chartShown = true;
            Model.RaiseShowChartRequest();
        }

        private void SelectOnlyThis()
        {
            var selection = Project?.Selection;
            if (selection != null && !(selection.Count == 1 && selection[0] == Model))
            {
                selection.DeselectAllItems(true);
            }
            Selected = true;
        }

        private void SelectRangeToThis()
        {
            var siblings = (Parent as GroupNodeViewModel)?.Children;
            var anchor = Project?.Selection.LastOrDefault();
            var from = siblings == null || anchor == null ? -1 : siblings.ToList().FindIndex(s => s.Node == anchor);
            if (from < 0)
            {
                Selected = true;
                return;
            }
            var to = siblings.IndexOf(this);
            for (int i = Math.Min(from, to); i <= Math.Max(from, to); i++)
            {
                siblings[i].Selected = true;
            }
        }

        private MainWindowViewModel FindMainWindowViewModel()
        {
            ViewModelBase parent = Parent;
            while (parent is NodeViewModel node)
            {
                if (node is EquationNodeViewModel equation && equation._mainWindowViewModel != null)
                    return equation._mainWindowViewModel;
                parent = node.Parent;
            }
            switch (parent)
            {
                case KanBanViewModel kanBan:
                    return kanBan.MainWindowVM;
                case FocusViewViewModel focusView:
                    return focusView.MainWindowViewModel;
                default:
                    return KanBanViewModel.Instance?.MainWindowVM;
            }
        }
    }
}
