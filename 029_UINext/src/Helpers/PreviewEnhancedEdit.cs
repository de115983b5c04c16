using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using FenbeRo;
using SpreadsheetGear;
using UINext.ViewModels;
using WorkbookView = SpreadsheetGear.Windows.Controls.WorkbookView;

namespace UINext.Helpers
{
    /// <summary>
    /// Editing of the model from its spreadsheet preview. A row of the preview shows the item
    /// named in its label column (ModelMakerOptions.InputNameColumn):
    /// - Shift+F2 in a row edits that item's formula in the formula bar, and the preview takes the
    ///   focus back on the same cell when the edit ends (checkForTransferBackToPreview);
    /// - Alt+Down in a cell without a list offers the names of the model's items
    ///   (InsertDropdownListOfLineItems); the name chosen is put in as a reference to that item
    ///   (InsertOneIngredient).
    /// Rows whose label was just changed in the preview no longer name their item until the
    /// preview is built again: they are skipped (IgnoreRow).
    /// </summary>
    public class PreviewEnhancedEdit
    {
        /// <summary>
        /// A list validation holds at most 255 characters.
        /// </summary>
        private const int MaximumListLength = 255;
        private readonly MainWindowViewModel _mainWindow;
        private readonly SingleFormulaInserter _formulaInserter;
        private readonly HashSet<(string Sheet, int Row)> _ignoredRows = new HashSet<(string Sheet, int Row)>();
        private IRange _cellToReturnTo;

        public PreviewEnhancedEdit(MainWindowViewModel mainWindow, SingleFormulaInserter formulaInserter, IInheritanceApplier inheritanceApplier)
        {
            Validator.Validate(mainWindow, nameof(mainWindow));
            Validator.Validate(formulaInserter, nameof(formulaInserter));
            _mainWindow = mainWindow;
            _formulaInserter = formulaInserter;
        }

        private IProject Project => _mainWindow.Project;

        public void OnEnhancedCellEdit(KeyEventArgs e, IRange cell)
        {
            var node = ItemOfRow(cell);
            if (node == null || !_mainWindow.FocusOn(node.Name))
            {
                return;
            }
            _cellToReturnTo = cell;
            if (_mainWindow.BeginEditEquationCommand?.CanExecute(null) == true)
            {
                _mainWindow.BeginEditEquationCommand.Execute(null);
            }
            if (e != null)
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Called when a formula edit ends: if it was started from the preview, the preview's cell
        /// is made active again.
        /// </summary>
        public void checkForTransferBackToPreview()
        {
            var cell = _cellToReturnTo;
            _cellToReturnTo = null;
            cell?.Activate();
        }

        public void IgnoreRow(IRange range)
        {
            if (range == null) return;
            _ignoredRows.Add((range.Worksheet.Name, range.Row));
        }

        /// <summary>
        /// Opens the cell's list of allowed values under it; the value chosen goes into the cell.
        /// </summary>
        public static void OpenDropDown(WorkbookView view, IRange cell)
        {
            if (view == null || cell == null || !cell.HasValidation || cell.Validation.Type != ValidationType.List)
            {
                return;
            }
            var menu = new ContextMenu { PlacementTarget = view, Placement = PlacementMode.MousePoint };
            foreach (var value in ListValues(cell.Validation.Formula1))
            {
                var item = new MenuItem { Header = value };
                item.Click += (s, e) => cell.Value = value;
                menu.Items.Add(item);
            }
            menu.IsOpen = menu.Items.Count > 0;
        }

        /// <summary>
        /// Gives the active cell a list of the items' names (as many as the list can hold, in
        /// name order) and opens it.
        /// </summary>
        public void InsertDropdownListOfLineItems(IEnumerable<IEquationNode> nodes, WorkbookView view)
        {
            var cell = view?.ActiveCell;
            if (nodes == null || cell == null)
            {
                return;
            }
            var list = "";
            foreach (var name in nodes.Select(n => n.Name).Where(n => !string.IsNullOrEmpty(n) && !n.Contains(",")).Distinct().OrderBy(n => n))
            {
                var longer = list.Length == 0 ? name : list + "," + name;
                if (longer.Length > MaximumListLength) break;
                list = longer;
            }
            if (list.Length == 0)
            {
                return;
            }
            if (cell.HasValidation)
            {
                cell.Validation.Delete();
            }
            cell.Validation.Add(ValidationType.List, ValidationAlertStyle.Information, ValidationOperator.Default, list, null);
            cell.Validation.InCellDropdown = true;
            OpenDropDown(view, cell);
        }

        /// <summary>
        /// The cell holds the name of an item chosen from its list: it becomes a reference to
        /// that item's named range, and the list is taken away.
        /// </summary>
        public void InsertOneIngredient(IRange range)
        {
            var name = range?.Text;
            var node = string.IsNullOrEmpty(name) ? null : Project?.FindEqnNodeByName(name, false);
            if (node == null || string.IsNullOrEmpty(node.ExcelNameName))
            {
                return;
            }
            _formulaInserter.AddToExistingVarsIfNeeded(node);
            range.Validation.Delete();
            range.Formula = "=" + node.ExcelNameName;
        }

        /// <summary>
        /// The item named in the cell's row, or null for an ignored row or a row naming none.
        /// </summary>
        private IEquationNode ItemOfRow(IRange cell)
        {
            if (cell == null || Project == null || _ignoredRows.Contains((cell.Worksheet.Name, cell.Row)))
            {
                return null;
            }
            var label = cell.Worksheet.Cells[cell.Row, ModelMakerOptions.Instance.InputNameColumn - 1].Text;
            return string.IsNullOrWhiteSpace(label) ? null : Project.FindEqnNodeByName(label.Trim(), false);
        }

        private static IEnumerable<string> ListValues(string formula1)
        {
            return (formula1 ?? "").TrimStart('=').Split(',').Select(v => v.Trim().Trim('"')).Where(v => v.Length > 0);
        }
    }
}
