using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Linq.Expressions;
using MaterialDesignThemes.Wpf;
using ModelMaker;
using FenbeRo;
using UINext.Compatibility;
using UINext.Helpers;
using System;

namespace UINext.ViewModels
{
    /// <summary>
    /// Carries a unit change to the save command: either one CurrentNode with a definite ignore
    /// flag, or SelectedNodes with a flag that is null when the nodes disagree; the property the
    /// chosen constructor does not set stays null.
    /// </summary>
    public class UnitNode : ViewModelBase
    {
        public IEquationNode CurrentNode { get; set; }
        public IEnumerable<IEquationNode> SelectedNodes { get; set; }
        public string SelectedUnit { get; set; }
        public bool UseExpected { get; set; }
        public bool? IgnoreIssues { get; set; }
        public UnitNode(IEquationNode currentNode, string newUnit, bool ignoreIssues, bool useExpected=false)
        {
            CurrentNode = currentNode;
            SelectedUnit = newUnit;
            UseExpected = useExpected;
            IgnoreIssues = ignoreIssues;
        }

        public UnitNode(IEnumerable<IEquationNode> selectedNodes, string newUnit, bool? ignoreIssues, bool useExpected=false)
        {
            SelectedNodes = selectedNodes;
            SelectedUnit = newUnit;
            UseExpected = useExpected;
            IgnoreIssues = ignoreIssues;
        }
    }

    public class UnitsDropdownVM : ViewModelBase, IDisposable
    {
        private WeakPropertyWatcher<IEquationNode> _propertyWatcher;
        private List<string> _masterUnitList;
        /// <summary>
        /// A unit text counts as valid when Unit.ValidateUnitsNew returns something other than
        /// null.
        /// </summary>
        private Func<string,bool> _unitValidator = unitText => Unit.ValidateUnitsNew(unitText) != null;
        public UnitNode newUnit;
        private bool? _ignoreIssues;
        private string _selectedUnit;
        private string _unitText;
        private List<string> _unitsList;

        private EquationNodeViewModel ParentViewModel { get; }

        public IEquationNode Model
        {
            get { return ParentViewModel?.Model; }
        }

        private IProject Project { get; }
        public IEquationNode CurrentNode { get; set; }
        public List<IEquationNode> ManyNode { get; set; }

        internal void Refresh()
        {
            // Units already has an initialiser, so this branch matters only if Units was later set
            // to null.
            if (Units == null)
            {
                Units = new ObservableCollection<string>();
            }
            Units.Clear();
            // The parent's project is used first; Project is set only by the multi-node
            // constructor and ParentViewModel only by the single-node one, so exactly one source
            // applies.
            if (ParentViewModel?.Project != null)
            {
                foreach(var unit in ParentViewModel.Project.UnitNamesInModel)
                {
                    if (!unit.Contains("<none>"))
                    {
                        Units.Add(unit);
                    }
                }
            }
            else if (Project != null)
            {
                foreach(var unit in Project.UnitNamesInModel)
                {
                    if (!unit.Contains("<none>"))
                    {
                        Units.Add(unit);
                    }
                }
            }
        }
        public RelayCommand<object> SaveCommand { get; set; }
        public RelayCommand<object> UseExpectedCommand { get; set; }

        private bool _initialising = true;
        public ObservableCollection<string> Units { get; set; } = new ObservableCollection<string>();

        public UnitsDropdownVM(EquationNodeViewModel parentViewModel, string unitText)
        {
            
            ParentViewModel = parentViewModel;
            SelectedUnit = unitText;
            // When the node's Units change, the watcher raises Units, UnitText and IgnoreIssues so
            // that bindings read them again; it does not rebuild the Units list itself.
            _propertyWatcher = new WeakPropertyWatcher<IEquationNode>(Model)
                .RegisterHandler(_ => _.Units, _ =>
                {
                    RaisePropertyChanged(nameof(Units));
                    RaisePropertyChanged(nameof(UnitText));
                    RaisePropertyChanged(nameof(IgnoreIssues));
                });

            SaveCommand = new RelayCommand<object>(Save);
            UseExpectedCommand = new RelayCommand<object>(UseExpected);
            // For one node the flag is copied from the node's bool, so it is never null in this
            // case.
            IgnoreIssues = setIgnoreIssues(parentViewModel);
        }

        private bool? setIgnoreIssues(EquationNodeViewModel parentViewModel)
        {
            return parentViewModel.Model.IgnoreUnitIssues;
        }
        private bool? setIgnoreIssues(List<IEquationNode> equationNodes)
        {
            // Gives a three-state result: [true, true] gives true, [false] or an empty list gives
            // false, and [true, false] gives null.
            var trueList = equationNodes.Where(x => x.IgnoreUnitIssues).Any();
            var falseList = equationNodes.Where(x => !x.IgnoreUnitIssues).Any();
            if (falseList && trueList)
            {
                return null;
            }
            else
            {
                return trueList;
            }
        }
        public UnitsDropdownVM(IProject project, List<IEquationNode> equationNodes)
        {
            Project = project;
            ManyNode = equationNodes;
            SaveCommand = new RelayCommand<object>(Save);
            UseExpectedCommand = new RelayCommand<object>(UseExpected);
            IgnoreIssues = setIgnoreIssues(equationNodes);
        }

        public bool? IgnoreIssues
        {
            get { return _ignoreIssues; }
            set
            {
                _ignoreIssues = value;
                RaisePropertyChanged(nameof(IgnoreIssues));
            }
        }

        public string SelectedUnit
        {
            get { return _selectedUnit == "<none>" ? "" : _selectedUnit; }
            set
            {
                if (value != null)
                {
                    _selectedUnit = value;
                    RaisePropertyChanged(nameof(SelectedUnit));
                }
            }
        }
        public string UnitText
        {
            get
            {
                if (Model != null)
                {
                    if (Model.Units == null || Model.Units.ExternalRepresentation == "")
                    {
                        _unitText = "<none>";
                        return _unitText;
                    }
                    else
                    {
                        _unitText = Model.Units.ExternalRepresentation;
                        return Model.Units.ExternalRepresentation;
                    }
                }
                else
                {
                    return _unitText;
                }
            }
            set
            {
                if (value != null)
                {
                    _unitText = value;
                    RaisePropertyChanged(nameof(UnitText));
                }
            }

        }

        public List<string> UnitsList
        {
            get { return _unitsList; }
            private set
            {
                _unitsList = value;
                RaisePropertyChanged(() => UnitsList);
            }
        }

        void Save(object sender)
        {
            //  if there's only one node
            if (ManyNode == null)
            {
                // For one node a null flag becomes false; the multi-node path passes null through,
                // which setIgnoreIssues uses for nodes that disagree.
                newUnit = new UnitNode(Model, SelectedUnit, IgnoreIssues.GetValueOrDefault(), false);
            }
            else
            {
                newUnit = new UnitNode(ManyNode, SelectedUnit, IgnoreIssues, false);
            }
            var command = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().CreateCommand("SaveUnitsCommand", newUnit);
            command.Execute(newUnit);
            // UnitText is updated only after the command has run. The sender then decides how the
            // UI closes: a sender whose type name is PopupBox gets IsPopupOpen set to false, and
            // any other sender is cast to a Window and closed.
            UnitText = SelectedUnit;
            // save the changes / applying the unit
            // tell the Popup to close
            if (sender.GetType().Name == "PopupBox")
            {
                var control = sender as PopupBox;
                control.IsPopupOpen = false;
            }
            else
            {
                var control = sender as System.Windows.Window;
                control.Close();
            }
        }

        void UseExpected(object sender)
        {
            //  if there's only one node
            if (ManyNode == null)
            {
                // This is the same as Save except that the last UnitNode argument is true, which
                // sets UseExpected.
                newUnit = new UnitNode(Model, SelectedUnit, IgnoreIssues.GetValueOrDefault(),true);
            }
            else
            {
                newUnit = new UnitNode(ManyNode, SelectedUnit, IgnoreIssues,true);
            }
            var command = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>().CreateCommand("SaveUnitsCommand", newUnit);
            command.Execute(newUnit);
            // UseExpected updates UnitText and closes the sender in the same way as Save.
            UnitText = SelectedUnit;
            // save the changes / applying the unit
            // tell the Popup to close
            if (sender.GetType().Name == "PopupBox")
            {
                var control = sender as PopupBox;
                control.IsPopupOpen = false;
            }
            else
            {
                var control = sender as System.Windows.Window;
                control.Close();
            }
        }

        public bool IgnoreUnitWarning { get; set; }

        public bool UseExpectedUnits { get; set; }

        public bool UnitsAreValid()
        {
            // This checks the cached _unitText field, which changes when UnitText is set or when
            // it is read while a model is present.
            return _unitValidator(_unitText);
        }

        public void Dispose()
        {
            // Only the single-node constructor sets ParentViewModel, so in the multi-node case
            // Dispose does nothing.
            ParentViewModel?.Dispose();
        }

        
    }
}
