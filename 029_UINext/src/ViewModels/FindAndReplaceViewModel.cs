/*
 * Implements the view model behind a find-and-replace dialog that searches a project's equation
 * nodes by name, formula text or unit text, then selects, lists or rewrites the matches.
 * NodesToSearch turns the SearchThrough choice into a set of nodes. FindAllMatchingNodes filters
 * that set according to SelectedSearchIn and stores the result in _foundNodes, which
 * SelectFoundNodes searches by name before handing the node to the report handler. Find Next keeps
 * an enumerator over the last result and reuses it only while three change flags stay false; the
 * setters of FindNodeName, SelectedSearchIn and SearchThrough raise those flags, and any change
 * forces a fresh search. Replace operations wrap their edits in a composite undo entry named
 * Replace, and a name clash stops a Replace All early.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using Syncfusion.UI.Xaml.Grid;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using UINext.Compatibility;

namespace UINext.ViewModels
{
    /// <summary>
    /// The parameterless constructor leaves the project, the handler, the commands and FoundNodes2
    /// unassigned, so only the two-argument constructor wires up the dialog's behaviour.
    /// </summary>
    public class FindAndReplaceViewModel : ViewModelBase
    {
        private IProject _project;
        /// <summary>
        /// Holds the last search result. It can be a deferred Where query (searchInNames and the
        /// empty-text branches return one), so enumerating it again re-runs the filter against
        /// current node names and state.
        /// </summary>
        private IEnumerable<IEquationNode> _foundNodes;
        private ISchematicReportHandler _handler;
        /// <summary>
        /// Set only by ReplaceTexts for name replacements; the flag below is reset to false once
        /// the message has been shown.
        /// </summary>
        private string _replaceErrorMessage = "";
        private bool _replaceHasAnError;
        private bool _isFindSelectedFirst = false;

        /// <summary>
        /// A missing project is reported to telemetry and gives an empty list rather than an
        /// exception; a SearchThrough value outside the four cases throws.
        /// </summary>
        private IEnumerable<IEquationNode> NodesToSearch
        {
            get
            {
                if (_project == null)
                {
                    Telemetry.SubmitIssue("Couldn't find the project when searching");
                    return new List<IEquationNode>();
                }
                switch (SearchThrough)
                {
                    case "Selected":
                        return _project.SelectedEquationNodes;
                    // Section scope is the group of the first selected equation node, subgroups
                    // included. With no equation node selected, it falls back to the first
                    // selected group that is not top-level.
                    case "Section":
                        IEquationNode firstEqnNode = _project.SelectedEquationNodes?.FirstOrDefault();
                        if (firstEqnNode != null)
                        {
                            return firstEqnNode.Group.ChildrenEqnNodesIncludingSubGroups();
                        }
                        else
                        {
                            IEnumerable<IGroupNode> selectedGroups = _project.Selection?.OfType<IGroupNode>().Where(x => !x.IsTopLevelNode);
                            if (selectedGroups.Any())
                            {
                                return selectedGroups.First().ChildrenEqnNodesIncludingSubGroups();
                            }
                        }
                        return new List<IEquationNode>();
                    // Sheet scope climbs from the first selected equation node to its
                    // UltimateParentGroup. With no equation selected it falls back to the first
                    // selected top-level group, and it gives an empty list when nothing qualifies.
                    case "Sheet":
                        IEquationNode firstEqn = _project.SelectedEquationNodes?.FirstOrDefault();
                        if (firstEqn != null)
                        {
                            IGroupNode parentGroup = firstEqn.UltimateParentGroup;
                            if (parentGroup == null)
                            {
                                return new List<IEquationNode>();
                            }
                            return parentGroup.ChildrenEqnNodesIncludingSubGroups();
                        }
                        IEnumerable<IGroupNode> selecteds = _project.TopLevelGroups?.Where(x => x.Selected);
                        if (selecteds.Any())
                        {
                            return selecteds.First().ChildrenEqnNodesIncludingSubGroups();
                        }
                        return new List<IEquationNode>();
                    case "Model":
                        return _project.EquationNodes();
                    default:
                        throw new System.InvalidOperationException("Can't search through " + SearchThroughWhat);
                }
            }
        }

        public ObservableCollection<IEquationNode> FoundNodes { get; set; }

        /// <summary>
        /// One row per match after Find All, pairing the group's fully qualified name, or "Unknown"
        /// when the node has no group, with the node name.
        /// </summary>
        public ObservableCollection<FoundNodesInfo> FoundNodes2 { get; set; }

        public string ReplaceNodeName { get; set; } = "";

        /// <summary>
        /// All four find and replace commands share CanBeExecuted, so they are enabled or disabled
        /// together by the search text.
        /// </summary>
        public FindAndReplaceViewModel(IProject proj, ISchematicReportHandler handler)
        {
            FoundNodes2 = new ObservableCollection<FoundNodesInfo>();
            _project = proj;
            _handler = handler;
            FindNextCommand = new RelayCommand<object>(FindNext, CanBeExecuted, false);
            FindAllCommand = new RelayCommand<object>(FindAll, CanBeExecuted, false);
            ReplaceNextCommand = new RelayCommand<object>(ReplaceNext, CanBeExecuted, false);
            ReplaceAllCommand = new RelayCommand<object>(ReplaceAll, CanBeExecuted, false);
            CancelCommand = new RelayCommand<object>(Cancel, false);
            SelectedItemChangedCommand = new RelayCommand<object>(OnSelectionChanged, false);
        }

        public FindAndReplaceViewModel()
        {
        }

        /// <summary>
        /// Cursor into _foundNodes for Find Next. findNextFirstTime and FindAll create it, and each
        /// Find Next advances it by one node.
        /// </summary>
        private IEnumerator<IEquationNode> enumerator;

        /// <summary>
        /// Continues from the stored enumerator only when the search text, field and scope are
        /// unchanged since the last search; otherwise it restarts with findNextFirstTime. An
        /// InvalidOperationException from MoveNext, which .NET collections raise when modified
        /// during enumeration, also restarts the search. Once the enumerator has passed the last
        /// match, every further click shows "No more to find" until something changes.
        /// </summary>
        private void FindNext(object sender)
        {
            _isFindSelectedFirst = true;
            if (!_findNodeNameIsChanged && !_selectedSearchInChanged && !_selectedSearchWhatChanged && enumerator != null)
            {
                try
                {
                    if (enumerator.MoveNext())
                    {
                        IEquationNode current = enumerator.Current;
                        if (current == null)
                        {
                            MessageBox.Show("No more to find");
                        }
                        else
                        {
                            SelectFoundNodes(current.Name);
                        }
                    }
                    else
                    {
                        MessageBox.Show("No more to find");
                    }
                }
                catch (InvalidOperationException)
                {
                    findNextFirstTime();
                }
            }
            else
            {
                findNextFirstTime();
            }
        }

        /// <summary>
        /// Runs a fresh search, selects the first match, clears the three change flags and stores a
        /// new enumerator over the result. The flags are cleared only when something was found, so
        /// after a miss the next Find Next searches again.
        /// </summary>
        private void findNextFirstTime()
        {
            UnselectAllNodes();
            _foundNodes = FindAllMatchingNodes();
            if (foundAny(_foundNodes))
            {
                IEquationNode firstOrDefault = _foundNodes.FirstOrDefault();
                // A null first element means the result held a null entry. That case is reported
                // and shown as an error instead of being passed to SelectFoundNodes.
                if (firstOrDefault == null)
                {
                    Telemetry.SubmitIssue("Could not find apparently found node");
                    MessageBox.Show("There was an unexpected issue with find. Please check the text you are searching for, and try again.");
                }
                else
                {
                    SelectFoundNodes(firstOrDefault.Name);
                }
                _findNodeNameIsChanged = false;
                _selectedSearchInChanged = false;
                _selectedSearchWhatChanged = false;
                enumerator = _foundNodes.GetEnumerator();
            }
            else
            {
                ShowFoundNodesList = false;
                MessageBox.Show(FindNodeName + " was not found");
            }
        }

        private bool _findNodeNameIsChanged { get; set; }

        /// <summary>
        /// Expects the command parameter to be the results grid. It refills FoundNodes2, selects
        /// the first grid row and, once a row is selected, selects that node in the view.
        /// </summary>
        private void FindAll(object sender)
        {
            SfDataGrid grid = sender as SfDataGrid;
            UnselectAllNodes();
            _foundNodes = FindAllMatchingNodes();
            if (foundAny(_foundNodes))
            {
                FoundNodes2.Clear();
                foreach (var node in _foundNodes)
                {
                    string groupName = "Unknown";
                    if (node.Group != null)
                    {
                        groupName = node.Group.FullyQualifiedName;
                    }
                    FoundNodesInfo nodeInfo = new FoundNodesInfo(groupName, node.Name);
                    FoundNodes2.Add(nodeInfo);
                }
                // No code here assigns SelectedEquationRow, and its setter ignores null, so the
                // block below depends on a row having been set from the view, either by this line
                // or earlier.
                grid.SelectedIndex = 0;
                if(SelectedEquationRow != null)
                {
                    // The enumerator is advanced once, so it sits on the first match and a
                    // following Find Next moves to the second.
                    enumerator = _foundNodes.GetEnumerator();
                    enumerator.MoveNext();
                    SelectFoundNodes(SelectedEquationRow.EquationName);
                    _findNodeNameIsChanged = false;
                    _selectedSearchInChanged = false;
                    _selectedSearchWhatChanged = false;
                }
                ShowFoundNodesList = true;
            }
            else
            {
                ShowFoundNodesList = false;
                MessageBox.Show(FindNodeName + " was not found");
            }
            _isFindSelectedFirst = false;
        }

        /// <summary>
        /// Does nothing when the replacement text is empty. Only the first match is edited, and
        /// each call re-runs the search: after a rename removes a match, the next call reaches the
        /// following node.
        /// </summary>
        private void ReplaceNext(object sender)
        {
            if (string.IsNullOrEmpty(ReplaceNodeName)) {
                return;
            }
            UnselectAllNodes();

            _foundNodes = FindAllMatchingNodes();
            if (foundAny(_foundNodes))
            {
                // The push and pop bracket the edit as one undo step, and PopComposite runs on
                // both the success path and the error path.
                UndoManager.Instance.PushComposite("Replace");
                IEquationNode nodeToReplace = _foundNodes.FirstOrDefault();
                ReplaceTexts(nodeToReplace);
                if (_replaceHasAnError)
                {
                    MessageBox.Show(_replaceErrorMessage, "Calmeto");
                    _replaceHasAnError = false;
                }
                else
                {
                    _handler.OnSelectedEquationNodeUpdated(nodeToReplace);
                    _handler.BringIntoView(nodeToReplace, true);
                    MessageBox.Show("Replaced " + FindNodeName + " with " + ReplaceNodeName);
                }
                UndoManager.Instance.PopComposite(false);
            }
            else
            {
                MessageBox.Show(FindNodeName + " was not found");
            }
        }

        /// <summary>
        /// Treats a null result the same as an empty one.
        /// </summary>
        private static bool foundAny(IEnumerable<IEquationNode> foundNodes)
        {
            return foundNodes != null && foundNodes.Any();
        }

        /// <summary>
        /// Replaces in every match of a fresh search. Formula and unit replacements never set the
        /// error flag, so only a name clash stops the loop early.
        /// </summary>
        private void ReplaceAll(object sender)
        {
            UnselectAllNodes();
            _foundNodes = FindAllMatchingNodes();
            int howMany = 0;
            if (foundAny(_foundNodes))
            {
                UndoManager.Instance.PushComposite("Replace");
                // ToList snapshots the matches before editing, because _foundNodes may be a
                // deferred query over the very names the loop changes.
                foreach (IEquationNode node in _foundNodes.ToList())
                {
                    ReplaceTexts(node);
                    howMany++;
                    if (_replaceHasAnError)
                    {
                        break;
                    }
                }
                // On an error only the message is shown. The count appears only when every
                // replacement succeeded, for example "3 replacements made" for three matches.
                if (_replaceHasAnError)
                {
                    MessageBox.Show(_replaceErrorMessage, "Calmeto");
                    _replaceHasAnError = false;
                }
                else
                {
                    MessageBox.Show(howMany + " replacements made");
                }
                UndoManager.Instance.PopComposite(false);
            }
            else
            {
                MessageBox.Show(FindNodeName + " was not found");
            }
        }

        /// <summary>
        /// Clears the search and replacement text and hides the results list. The window closes
        /// only when the command parameter is the Window itself.
        /// </summary>
        private void Cancel(object sender)
        {
            Window window = sender as Window;
            FindNodeName = "";
            ReplaceNodeName = "";
            ShowFoundNodesList = false;
            if (window != null)
            {
                window.Close();
            }
        }

        /// <summary>
        /// Expects the parameter to be a FoundNodesInfo row; its name is looked up in _foundNodes
        /// by exact match.
        /// </summary>
        private void OnSelectionChanged(object sender)
        {
            FoundNodesInfo item = sender as FoundNodesInfo;
            SelectFoundNodes(item.EquationName);
        }

        /// <summary>
        /// ToList forces the deferred Select to run, so its side effect of clearing Selected
        /// happens; without it the query would never execute. Only nodes inside the current scope
        /// are unselected.
        /// </summary>
        private void UnselectAllNodes()
        {
            NodesToSearch.Where(node => node.Selected)
                .Select(n =>
                {
                    n.Selected = false;
                    return n;
                })
                .ToList();
        }

        /// <summary>
        /// An empty search text finds nothing for names. For formulas it gives nodes that are
        /// inputs or placeholders, and for units it gives nodes without units.
        /// </summary>
        private IEnumerable<IEquationNode> FindAllMatchingNodes()
        {
            switch (SelectedSearchIn)
            {
                case "Names":
                    if (string.IsNullOrEmpty(FindNodeName))
                    {
                        return new List<IEquationNode>();
                    }
                    else
                    {
                        return searchInNames(NodesToSearch);
                    }
                case "Formulas":
                    return searchInFormulas(NodesToSearch);
                case "Units":
                    return searchInUnits(NodesToSearch);
                default:
                    throw new System.InvalidOperationException("Cannot search in " + SelectedSearchIn);
            }
        }

        /// <summary>
        /// When text is given, nodes with null Units are skipped. Case-insensitive matching
        /// upper-cases both strings, so "kg" matches "KG/m".
        /// </summary>
        private IEnumerable<IEquationNode> searchInUnits(IEnumerable<IEquationNode> nodesToSearch)
        {
            if (string.IsNullOrEmpty(FindNodeName))
            {
                return nodesToSearch.Where(x => x.HasUnits == false);
            }
            var foundList = new List<IEquationNode>();
            foreach (var node in nodesToSearch)
            {
                if (node.Units != null)
                {
                    if (IsCaseSensitive)
                    {
                        if (node.Units.ExternalRepresentation.Contains(FindNodeName))
                        {
                            foundList.Add(node);
                        }
                    }
                    else
                    {
                        if (node.Units.ExternalRepresentation.ToUpper().Contains(FindNodeName.ToUpper()))
                        {
                            foundList.Add(node);
                        }
                    }
                }

            }
            return foundList;
        }

        /// <summary>
        /// Nodes with a null or empty EquationLocal are skipped; matching works the same way as in
        /// searchInUnits.
        /// </summary>
        private IEnumerable<IEquationNode> searchInFormulas(IEnumerable<IEquationNode> nodesToSearch)
        {
            if (string.IsNullOrEmpty(FindNodeName))
            {
                return nodesToSearch.Where(x => x.IsInput || x.IsPlaceholder);
            }
            var foundList = new List<IEquationNode>();
            foreach (var node in nodesToSearch)
            {
                if (!string.IsNullOrEmpty(node.EquationLocal))
                {
                    if (IsCaseSensitive)
                    {
                        if (node.EquationLocal.Contains(FindNodeName))
                        {
                            foundList.Add(node);
                        }
                    }
                    else
                    {
                        if (node.EquationLocal.ToUpper().Contains(FindNodeName.ToUpper()))
                        {
                            foundList.Add(node);
                        }
                    }
                }

            }
            return foundList;
        }

        /// <summary>
        /// Returns a deferred query whose lambdas read FindNodeName and IsCaseSensitive through
        /// this object. The result therefore reflects their values when it is enumerated, not when
        /// it is built.
        /// </summary>
        private IEnumerable<IEquationNode> searchInNames(IEnumerable<IEquationNode> nodes)
        {
            if (IsCaseSensitive)
            {
                return nodes.Where(node => node.Name.Contains(FindNodeName));
            }
            else
            {
                return nodes.Where(node => node.Name.ToUpper().Contains(FindNodeName.ToUpper()));
            }
        }

        /// <summary>
        /// If the name no longer appears in _foundNodes, for example after a rename, nothing is
        /// selected.
        /// </summary>
        private void SelectFoundNodes(string searcedText)
        {
            // The node is looked up by an exact match on its name. Nodes that are a sum of the
            // rows above are never brought into view.
            IEquationNode nodeToFocus = _foundNodes.FirstOrDefault(x => x.Name == searcedText);
            if (nodeToFocus != null && !nodeToFocus.IsSumOfAbove)
            {
                _handler.OnSelectedEquationNodeUpdated(nodeToFocus);
                _handler.BringIntoView(nodeToFocus, true);
                CheckIfFocusModeIsOn(nodeToFocus);
            }
        }

        /// <summary>
        /// Returns true for any non-empty text, whitespace included: for "  " IsNullOrEmpty is
        /// false, so the first test already passes.
        /// </summary>
        private bool CanBeExecuted(object obj)
        {
            if (!string.IsNullOrEmpty(FindNodeName) || !string.IsNullOrWhiteSpace(FindNodeName))
                return true;
            return false;
        }

        /// <summary>
        /// Set raises a notification only when the value differs, but the change flag is raised on
        /// every assignment, so setting the same scope again still forces a fresh search.
        /// </summary>
        public string SearchThrough
        {
            get { return _selectedSearchThrough; }
            set
            {
                Set(() => SearchThrough, ref _selectedSearchThrough, value);
                _selectedSearchWhatChanged = true;
            }
        }

        private string _selectedSearchThrough = "Model";

        /// <summary>
        /// A new collection is built on every get, so each read gets a separate but equal list.
        /// </summary>
        public ObservableCollection<string> SearchIn
        {
            get
            {
                return new ObservableCollection<string>() { "Names", "Formulas", "Units" };
            }
        }

        private bool _selectedSearchInChanged { get; set; }
        private bool _selectedSearchWhatChanged { get; set; }

        /// <summary>
        /// These are the four values NodesToSearch handles; any other SearchThrough value makes it
        /// throw.
        /// </summary>
        public ObservableCollection<string> SearchThroughWhat
        {
            get
            {
                return new ObservableCollection<string>() { "Selected", "Section", "Sheet", "Model" };
            }
        }

        /// <summary>
        /// Unlike SearchThrough, the change flag and the notification happen only when the value
        /// actually changes.
        /// </summary>
        public string SelectedSearchIn
        {
            get
            {
                return _SelectedSearchIn;
            }

            set
            {
                if (_SelectedSearchIn != value)
                {
                    _SelectedSearchIn = value;
                    _selectedSearchInChanged = true;
                    RaisePropertyChanged("SelectedSearchIn");
                }
            }
        }

        private string _SelectedSearchIn = "Names";

        /// <summary>
        /// Same change-only rule as SelectedSearchIn. CanBeExecuted reads this value to enable the
        /// commands.
        /// </summary>
        public string FindNodeName
        {
            get
            {
                return _find;
            }

            set
            {
                if (_find != value)
                {
                    _find = value;
                    _findNodeNameIsChanged = true;
                    RaisePropertyChanged("FindNodeName");
                }
            }
        }

        public bool IsCaseSensitive { get; set; }

        /// <summary>
        /// Raises a notification on every assignment, even when the value is unchanged.
        /// </summary>
        public bool ShowFoundNodesList
        {
            get
            {
                return _showFoundNodesList;
            }
            set
            {
                _showFoundNodesList = value;
                RaisePropertyChanged("ShowFoundNodesList");
            }
        }

        /// <summary>
        /// Null assignments are ignored, so clearing the grid's selection keeps the last row for
        /// FindAll.
        /// </summary>
        public FoundNodesInfo SelectedEquationRow
        {
            get => _selectedEquationRow;
            set
            {
                if (value != null && _selectedEquationRow != value)
                {
                    _selectedEquationRow = value;
                    RaisePropertyChanged("SelectedEquationRow");
                }
            }
        }

        private FoundNodesInfo _selectedEquationRow;
        private string _find;
        private bool _showFoundNodesList;

        public RelayCommand<object> FindNextCommand { get; set; }

        public RelayCommand<object> FindAllCommand { get; set; }

        public RelayCommand<object> ReplaceNextCommand { get; set; }

        public RelayCommand<object> ReplaceAllCommand { get; set; }

        public RelayCommand<object> CancelCommand { get; set; }

        public RelayCommand<object> SelectedItemChangedCommand { get; set; }


        /// <summary>
        /// The search text is escaped so it matches literally, and each "$" in the replacement is
        /// doubled because Regex.Replace treats "$" as a substitution marker. Example: input
        /// "Cost", search "cost", replacement "Price$" gives "Price$".
        /// </summary>
        private static string ReplaceCaseInsensitiveText(string input, string search, string replacement)
        {
            string result = Regex.Replace(input,
                                 Regex.Escape(search), replacement.Replace("$", "$$"),
                                 RegexOptions.IgnoreCase);
            return result;
        }

        /// <summary>
        /// Returns "" on success or an error message, and ReplaceTexts treats any non-empty result
        /// as an error. Example: name "TotalCost", find "cost", replace "Price", case-insensitive,
        /// gives "TotalPrice", which is applied only if no other node already has that name.
        /// </summary>
        private string ReplaceTextInName(IEquationNode nodeToReplace)
        {
            IProject project = nodeToReplace.Parent;
            string nodeName = nodeToReplace.Name;
            string newName;
            if (IsCaseSensitive)
            {
                newName = nodeName.Replace(FindNodeName, ReplaceNodeName);
            }
            else
            {
                newName = ReplaceCaseInsensitiveText(nodeName, FindNodeName, ReplaceNodeName);
            }
            // A missing parent is reported to telemetry, and the rename is refused.
            if (project == null)
            {
                Telemetry.SubmitIssue(nodeToReplace.Name + " has no parent diagram", nodeToReplace);
                return nodeToReplace.Name + " has no parent diagram";
            }
            if (project.HasEqnNodeOfName(newName, false, nodeToReplace))
            {
                return "That would create a calculation called " + newName + " but one of that name already exists in the model.";
            }
            else
            {
                nodeToReplace.Name = newName;
                return "";
            }
        }

        /// <summary>
        /// Every occurrence in the formula is replaced, not only the first.
        /// </summary>
        private void ReplaceTextInFormula(IEquationNode nodeToReplace)
        {
            if (IsCaseSensitive)
            {
                nodeToReplace.EquationLocal = nodeToReplace.EquationLocal.Replace(FindNodeName, ReplaceNodeName);
            }
            else
            {
                nodeToReplace.EquationLocal = ReplaceCaseInsensitiveText(nodeToReplace.EquationLocal, FindNodeName, ReplaceNodeName);
            }
        }

        /// <summary>
        /// If the replacement leaves an empty representation, the units are cleared instead of
        /// rebuilt. Example: units "kg", find "kg", replace "" sets Units to null; otherwise
        /// MakeNew builds new units from the edited text.
        /// </summary>
        private void ReplaceTextInUnit(IEquationNode nodeToReplace)
        {
            string newUnitsRepresentation;
            if (IsCaseSensitive)
            {
                newUnitsRepresentation = nodeToReplace.Units.ExternalRepresentation.Replace(FindNodeName, ReplaceNodeName);
            }
            else
            {
                newUnitsRepresentation = ReplaceCaseInsensitiveText(nodeToReplace.Units.ExternalRepresentation, FindNodeName, ReplaceNodeName);
            }
            if (string.IsNullOrEmpty(newUnitsRepresentation))
            {
                nodeToReplace.Units = null;
                return;
            }
            nodeToReplace.Units = nodeToReplace.Units.MakeNew(newUnitsRepresentation);
        }

        /// <summary>
        /// Any field other than Names and Formulas is treated as Units. On every name replacement
        /// _replaceErrorMessage is overwritten, with "" on success.
        /// </summary>
        private void ReplaceTexts(IEquationNode nodeToReplace)
        {
            switch (SelectedSearchIn)
            {
                case "Names":
                    _replaceErrorMessage = ReplaceTextInName(nodeToReplace);
                    if (!string.IsNullOrEmpty(_replaceErrorMessage)) { _replaceHasAnError = true; }
                    break;
                case "Formulas":
                    ReplaceTextInFormula(nodeToReplace);
                    break;
                default:
                    ReplaceTextInUnit(nodeToReplace);
                    break;
            }
        }

        /// <summary>
        /// Compares the handler state by its string form. In that mode the project's selection is
        /// replaced by this one node, and a focus view, if it is the main window's child view
        /// model, is told to focus it before the shared report handler is notified.
        /// </summary>
        private void CheckIfFocusModeIsOn(IEquationNode nodeToFocus)
        {
            if (_handler.State.ToString() == "FocusOneItem")
            {
                nodeToFocus.Parent.Selection.DeselectAllItems(false);
                nodeToFocus.Selected = true;
                var viewModel = (ProjectReportHandler.Instance.GetMainWindowViewModel());
                if (viewModel == null || viewModel.ChildViewModel == null) { return; }
                var focusViewViewModel = viewModel.ChildViewModel as FocusViewViewModel;
                if (focusViewViewModel != null)
                {
                    focusViewViewModel.FocusIEquationNode(nodeToFocus);
                }
                ProjectReportHandler.Instance.OnSelectedEquationNodeUpdated();
            }
        }
    }
}
