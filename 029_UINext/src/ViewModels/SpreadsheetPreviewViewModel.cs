/*
 * Backs a spreadsheet preview of the project's model and turns edits made in the grid into changes
 * to the model. The view forwards selection changes, cell begin-edit, end-edit and cell-clear
 * events to the internal handlers. OnCellBeginEdit must run before OnCellEndEdit: it records
 * whether the cell was empty and, for name and title columns, what it held, and OnCellEndEdit
 * reads those and then clears them. Name-column edits add, rename or delete variables;
 * title-column edits add or rename groups under the worksheet's top-level group; units-column
 * edits change an item's units and extend the unit list validation. Zoom is kept per sheet name.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using GalaSoft.MvvmLight.Messaging;
using FenbeRo;
using SpreadsheetGear;
using SpreadsheetGear.Windows.Controls;
using System;
using System.CodeDom;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using UINext.Helpers;
using UINext.Services;

namespace UINext.ViewModels
{
    public class SpreadsheetPreviewViewModel : ViewModelBase
    {
        public MainWindowViewModel MainWindow { get; private set; }
        SpreadsheetGear.ISheet activeSheet;
        public SpreadsheetGear.ISheet ActiveSheet
        {
            get { return activeSheet; }
            set
            {
                // Set returns true only when the sheet actually changes. Scale is re-raised then
                // because its value depends on which sheet is active.
                if (Set(ref activeSheet, value))
                    RaisePropertyChanged(nameof(Scale));
            }
        }

        /// <summary>
        /// Keyed by sheet name, so a renamed sheet starts again at a scale of 1.0.
        /// </summary>
        Dictionary<string, double> sheetScales = new Dictionary<string, double>();
        public double Scale
        {
            get
            {
                // The entry for a sheet is created at 1.0 on first access. With no active sheet
                // the getter returns 1 and the setter does nothing.
                if (ActiveSheet != null)
                {
                    string name = activeSheet.Name;
                    if (!sheetScales.ContainsKey(name))
                        sheetScales.Add(name, 1.0);
                    return sheetScales[name];
                }
                return 1;
            }
            set
            {
                if (ActiveSheet != null)
                {
                    string name = activeSheet.Name;
                    if (!sheetScales.ContainsKey(name))
                        sheetScales.Add(name, 1.0);
                    // The real value lives in the dictionary keyed by sheet name, so it is stored
                    // there before the Scale change is raised.
                    sheetScales[name] = value;
                    RaisePropertyChanged(nameof(Scale));
                }
            }
        }

        bool isVisible;
        public bool IsVisible
        {
            get { return isVisible; }
            set { Set(ref isVisible, value); }
        }

        bool isEmbedded;
        public bool IsEmbedded
        {
            get { return isEmbedded; }
            set { Set(ref isEmbedded, value); }
        }

        bool needsRefresh;
        public bool NeedsRefresh
        {
            get { return needsRefresh; }
            set
            {
                // Unlike the Set-based properties, this raises a notification on every assignment,
                // even when the value is unchanged, and then updates the window title to match.
                needsRefresh = value;
                RaisePropertyChanged(nameof(NeedsRefresh));
                if (value)
                    PreviewWindowTitle = "Preview ( Needs refresh )";
                else
                    PreviewWindowTitle = "Preview";
            }
        }


        private bool editingEmptyCell = false;
        private List<string> _unitNames; // this is basically the same as Project.UnitNamesInModel, but needs to be retained if the validation in the spreadsheet changes.

        /// <summary>
        /// MainWindow.Project must already exist, because it is captured once here and its change
        /// events are subscribed.
        /// </summary>
        public SpreadsheetPreviewViewModel(MainWindowViewModel mainWindowViewModel)
        {
            MainWindow = mainWindowViewModel;
            IsVisible = false;
            IsEmbedded = true;
            PreviewWindowTitle = "Preview";

            Project = MainWindow.Project;
            Project.PropertyChanged += Project_PropertyChanged;

            _unitNames = Project.UnitNamesInModel;
        }

        /// <summary>
        /// Only a Dirty change to true sets NeedsRefresh. When the project becomes clean, the flag
        /// is left as it is.
        /// </summary>
        private void Project_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs args)
        {
            if (args.PropertyName == "Dirty")
                if (Project.Dirty)
                    NeedsRefresh = true;
        }

        /// <summary>
        /// Units-column cells are not snapshotted here. Their end-edit path uses only the new
        /// entry.
        /// </summary>
        internal void OnCellBeginEdit(SpreadsheetGear.Windows.Controls.CellBeginEditEventArgs e, SpreadsheetGear.IRange activeCell)
        {
            editingEmptyCell = isEmpty(activeCell);

            if (inLabelColumn(activeCell) || inHeaderColumn(activeCell))
                _previousCellContents = new RangeContents(activeCell);
        }

        /// <summary>
        /// The validation list always comes from _unitNames joined by commas. For example,
        /// ["m","kg"] becomes "m,kg". An existing validation is modified in place; otherwise a new
        /// one is added.
        /// </summary>
        private void addValidation(SpreadsheetGear.IRange activeCell, List<string> unitNamesInModel)
        {
            if (hasValidation(activeCell))
                activeCell.Validation.Modify(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Equal, string.Join(",", _unitNames), "");
            else
                activeCell.Validation.Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Equal, string.Join(",", _unitNames), "");
            activeCell.Validation.ErrorMessage = "You have added a new unit";
            activeCell.Validation.ErrorTitle = "Calmeto";
        }

        /// <summary>
        /// Reading Formula1 serves as a probe. An InvalidOperationException from that read is taken
        /// to mean the range has no validation.
        /// </summary>
        private static bool hasValidation(IRange range)
        {
            try
            {
                string _ = range.Validation.Formula1;
                return true;
            }
            catch (System.InvalidOperationException)
            {
                return false;
            }
        }

        private bool inUnitsColumn(IRange activeCell)
        {
            return inColumn(activeCell, ModelMakerOptions.Instance.InputUnitsColumn);
        }

        private bool isEmpty(SpreadsheetGear.IRange activeCell)
        {
            return activeCell.Value == null;
        }

        /// <summary>
        /// Each column test is checked independently, in the order name, units, title, so a cell
        /// whose column matches more than one option runs each matching handler. The begin-edit
        /// snapshot is discarded at the end either way.
        /// </summary>
        internal void OnCellEndEdit(SpreadsheetGear.Windows.Controls.CellEndEditEventArgs e)
        {
            IRange activeCell = e.ActiveCell;

            if (inLabelColumn(activeCell))
                processLabelColumnEdit(e);
            if (inUnitsColumn(activeCell))
                processUnitsColumnEdit(e);
            if (inHeaderColumn(activeCell))
                processHeaderColumnEdit(e);

            _previousCellContents = null;
        }

        /// <summary>
        /// An edit into an empty title cell creates a section. Otherwise a rename happens only when
        /// the old text was non-empty and differs from the entry. Any failure sets Cancel on the
        /// edit.
        /// </summary>
        private void processHeaderColumnEdit(CellEndEditEventArgs e)
        {
            string worksheetName = e.ActiveCell.Worksheet.Name;
            if (editingEmptyCell)
            {
                // adding a new section at the top or in a group
                if (!addNewSection(e.Entry, worksheetName))
                {
                    MessageBox.Show("Could not add a new section called " + e.Entry + ". There may be one of that name already.");
                    e.Cancel = true;
                }
            }
            else if (!string.IsNullOrEmpty(_previousCellContents?.Text) && e.Entry != _previousCellContents.Text)
            {
                if (!updateSectionName(_previousCellContents, worksheetName, e.Entry))
                    e.Cancel = true;
            }
        }

        /// <summary>
        /// Finds the top-level group named after the worksheet, then searches it for a group whose
        /// name is the old cell text. Because the search checks the starting group first, a title
        /// matching the worksheet's own name renames that top-level group.
        /// </summary>
        private bool updateSectionName(RangeContents previousCellContents, string worksheetName, string entry)
        {
            var worksheetGroup = Project.TopLevelGroups.Where(x => x.Name == worksheetName).FirstOrDefault();
            if (worksheetGroup == null)
                return false;
            IGroupNode gn = findChildGroupOfNameRecurse(worksheetGroup, previousCellContents.Text);
            if (gn == null)
                return false;
            gn.Name = entry;
            return true;
        }

        /// <summary>
        /// Depth-first and pre-order: a group is tested before its child groups, and the first
        /// match wins. Returns null when nothing matches.
        /// </summary>
        private IGroupNode findChildGroupOfNameRecurse(IGroupNode parentGroup, string name)
        {
            if (parentGroup.Name == name)
                return parentGroup;
            var childGroups = parentGroup.Children.OfType<IGroupNode>();
            foreach (var child in childGroups)
            {
                var result = findChildGroupOfNameRecurse(child, name);
                if (result != null)
                    return result;

            }
            return null;
        }

        /// <summary>
        /// Fails if there is no group for the worksheet, or if one of its direct child groups
        /// already has the name. Deeper groups are not checked for duplicates.
        /// </summary>
        private bool addNewSection(string entry, string worksheetName)
        {
            var worksheetGroup = Project.TopLevelGroups.Where(x => x.Name == worksheetName).FirstOrDefault();
            if (worksheetGroup == null)
                return false;
            if (worksheetGroup.Children.OfType<IGroupNode>().Where(x => x.Name == entry).Any())
                return false;
            var newGroup = Project.NodeFactory.GroupNode(Project);
            newGroup.Name = entry;
            newGroup.MoveToGroup(worksheetGroup);
            return true;
        }

        private bool inHeaderColumn(IRange activeCell)
        {
            return inColumn(activeCell, ModelMakerOptions.Instance.TitleColumn);
        }

        /// <summary>
        /// A name typed into an empty cell adds a variable, and nothing is cancelled if that fails.
        /// For a changed name, IgnoreRow is called whether or not the rename succeeded.
        /// </summary>
        private void processLabelColumnEdit(CellEndEditEventArgs e)
        {
            if (editingEmptyCell)
                addNewBlock(e.Entry, e.ActiveCell.Worksheet.Name);
            else if (!string.IsNullOrEmpty(_previousCellContents?.Text) && e.Entry != _previousCellContents.Text)
            {
                if (!updateLabel(_previousCellContents, e.Entry))
                    e.Cancel = true;
                EnhancedEditor.IgnoreRow(e.ActiveCell);
            }
        }

        /// <summary>
        /// The validation list is extended with a new unit before the item's units are set to it.
        /// </summary>
        private void processUnitsColumnEdit(CellEndEditEventArgs e)
        {
            updateValidationIfNeededForNewItem(e.ActiveCell, e.Entry);
            updateItemUnits(e.ActiveCell, e.Entry);
        }

        /// <summary>
        /// Clearing a name cell goes through updateLabel with an empty name, which asks the user
        /// before deleting. If the user declines or the item is not found, the row is not passed to
        /// IgnoreRow. An empty old text makes updateLabel throw ArgumentNullException.
        /// </summary>
        internal void OnEnhancedCellClear(SpreadsheetGear.IRange range, RangeContents oldContents)
        {
            if (inLabelColumn(range))
            {
                if (!updateLabel(oldContents, ""))
                    return;
                EnhancedEditor.IgnoreRow(range);
            }
            else if (inUnitsColumn(range))
            {
                updateValidationIfNeededForNewItem(range, "");
                updateItemUnits(range, "");
            }
        }

        private void updateItemUnits(IRange activeCell, string entry)
        {
            // not using activeCell.Offset because we don't know that it will be in a column next to the name
            string oldItemName = activeCell.Offset(0, -activeCell.Column).Offset(0, ModelMakerOptions.Instance.InputNameColumn - 1).Text.Trim();
            if (!string.IsNullOrEmpty(oldItemName))
            {
                var item = Project.FindEqnNodeByName(oldItemName, false);
                if (item == null)
                {
                    // strip the [] and try again
                    oldItemName = oldItemName.Trim().TrimEnd(']').TrimStart('[');
                    item = Project.FindEqnNodeByName(oldItemName, false);
                }
                if (item != null)
                    item.Units = item.Units.MakeNew(entry);
            }
        }

        /// <summary>
        /// Returns true when the name is unchanged, the item was renamed, or the item was deleted.
        /// Returns false when the item is not found, the user declines deletion, or the new name is
        /// already taken.
        /// </summary>
        private bool updateLabel(RangeContents oldRangeContents, string newItemName)
        {
            string oldItemName = oldRangeContents.Text;
            if (string.IsNullOrEmpty(oldItemName))
                throw new ArgumentNullException("oldItemName");
            if (oldItemName == newItemName)
                return true; // no change
            var item = Project.FindEqnNodeByName(oldItemName, false);
            if (item == null)
                return false; // the thing to edit does not exist!
            // An empty new name deletes the item only if the user agrees; if they decline, the
            // edit is refused.
            if (string.IsNullOrEmpty(newItemName))
            {
                if (!userHappyToDeleteItem(oldItemName))
                    return false;
                Project.RemoveNode(item, true, true);
                return true;
            }
            var itemWithNewName = Project.FindEqnNodeByName(newItemName, false);
            if (itemWithNewName != null)
            {
                // we have a conflict, so prompt user
                return dealWithNameConflict(oldRangeContents, item, itemWithNewName);
            }
            item.Name = newItemName;
            return true;
        }

        /// <summary>
        /// Both Yes and No lead to false, so the rename is refused whichever button is pressed.
        /// </summary>
        private bool dealWithNameConflict(RangeContents oldRangeContents, IEquationNode itemToChange, IEquationNode existingItemofNewName)
        {
            MessageBoxResult mbr = MessageBox.Show($"{existingItemofNewName} is already in the model. Do you want to merge {itemToChange.Name} with it?", "Calmeto", MessageBoxButton.YesNo);
            switch (mbr)
            {
                case MessageBoxResult.Yes:
                    MessageBox.Show("Sorry this is not yet implemented.");
                    return false;
                case MessageBoxResult.No:
                    return false;
                default:
                    throw new InvalidOperationException();
            }
        }

        private bool userHappyToDeleteItem(string oldItemName)
        {
            var choice = MessageBox.Show($"Are you sure you want to delete {oldItemName} from the model?", "Calmeto", MessageBoxButton.YesNo);
            var result = choice == MessageBoxResult.Yes;
            return result;
        }

        /// <summary>
        /// Acts only on cells that already carry validation. Because listContains counts an empty
        /// entry as present, blanks are never added.
        /// </summary>
        private void updateValidationIfNeededForNewItem(IRange activeCell, string entry)
        {
            if (activeCell.HasValidation && !listContains(activeCell.Validation.Formula1, entry))
                addUnitToModel(activeCell.Validation, entry);

        }

        /// <summary>
        /// Adds the entry to _unitNames and to the cell's own list. For example, "m,kg" with "s"
        /// becomes "m,kg,s", so later selections also offer it.
        /// </summary>
        private void addUnitToModel(IValidation validation, string entry)
        {
            _unitNames.Add(entry);
            validation.Modify(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Equal, validation.Formula1 + ',' + entry, "");
        }

        private static bool listContains(string formula1, string entry)
        {
            // Split on commas with exact, case-sensitive matching and no trimming, so "kg" is not
            // found in "m, kg".
            if (string.IsNullOrEmpty(entry))
                return true;
            bool result = formula1.Split(',').Contains(entry);
            return result;
        }

        /// <summary>
        /// Each single-cell selection in the units column rebuilds that cell's list validation from
        /// _unitNames.
        /// </summary>
        internal void OnSelectionChanged(IRange e)
        {
            if (e != null && e.CellCount == 1 && inUnitsColumn(e))
                addValidation(e, _unitNames);            
        }

        /// <summary>
        /// If no worksheet group matches, the new variable stays wherever AddNewVariable put it.
        /// </summary>
        private void addNewBlock(string entry, string worksheetName)
        {
            // If no variable is created, nothing is named or moved.
            var item = Project.AddNewVariable();
            if (item == null)
                return;
            item.Name = entry;
            var worksheetGroup = Project.TopLevelGroups.Where(x => x.Name == worksheetName).FirstOrDefault();
            if (worksheetGroup != null)
                item.MoveToGroup(worksheetGroup);
        }

        private RangeContents _previousCellContents;

        private bool inLabelColumn(IRange pRange)
        {
            return inColumn(pRange, ModelMakerOptions.Instance.InputNameColumn);
        }

        private static bool inColumn(IRange pRange, int col)
        {
            // Column is zero-based and compared plus one, so the option values count from 1. For
            // example, column index 0 matches option 1.
            return pRange.Column + 1 == col;
        }

        private string previewWindowTitle;
        public string PreviewWindowTitle
        {
            get { return previewWindowTitle; }
            set { Set(ref previewWindowTitle, value); }
        }

        private PreviewEnhancedEdit _enhancedEditor;

        internal PreviewEnhancedEdit EnhancedEditor
        {
            // Built lazily, only once both the formula inserter and the inheritance applier exist.
            // Until then this returns null, and each later access tries again.
            get
            {
                if (_enhancedEditor == null)
                {
                    var formulaInserter = Project.SingleFormulaInserter;
                    var instance = Project.InheritanceApplierInstance;
                    if (formulaInserter != null && instance != null)
                        _enhancedEditor = new PreviewEnhancedEdit(MainWindow, Project.SingleFormulaInserter, Project.InheritanceApplierInstance);
                }
                return _enhancedEditor;
            }
        }

        public IProject Project { get; private set; }
    }
}
