/*
 * Hosts an embedded SpreadsheetGear grid with a formula bar and status bar, customises the grid's
 * context menu, and turns key presses and grid events into model operations handled by the view
 * model and a command service. Selection changes snapshot the selected cells into
 * previousContents, and a later change that empties one of those cells passes its snapshot to the
 * view model. The end of a cell edit records the edited cell so that the next selection move can
 * be cancelled. Ctrl+[ parses the active cell's formula and jumps to its first cell reference, and
 * the F9 variants recalculate the workbook and then run a preview, validate or send-to-Excel
 * command.
 */
using ClipboardLinker;
using Irony.Parsing;
using Microsoft.Xaml.Behaviors;
using ModelMaker;
using FenbeRo;
using SpreadsheetGear;
using SpreadsheetGear.Editing;
using SpreadsheetGear.Formatting;
using SpreadsheetGear.Windows.Controls;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Threading;
using Syncfusion.Windows.Shared;
using UINext.Compatibility;
using UINext.Helpers;
using UINext.ViewModels;
using Application = System.Windows.Application;
using Clipboard = System.Windows.Clipboard;
using XLParser;
using Cursors = System.Windows.Input.Cursors;
using Cursor = System.Windows.Input.Cursor;
using WorkbookDesigner = SpreadsheetGear.Windows.Forms.WorkbookDesigner;
using WorkbookExplorer = SpreadsheetGear.Windows.Forms.WorkbookExplorer;

namespace UINext.Views
{
    /// <summary>
    ///     Interaction logic for PreviewPane.xaml
    /// </summary>
    public partial class PreviewPane : UserControl, IView, ISpreadsheetPreviewHost
    {
        /// <summary>
        /// Holds at most one advanced designer window; opening another closes the current one
        /// first.
        /// </summary>
        private WorkbookDesigner _designer;

        /// <summary>
        /// Snapshots of the selected cells, rebuilt on every selection change and read when a cell
        /// is emptied, so the view model can see what was there before.
        /// </summary>
        Dictionary<IRange, RangeContents> previousContents = new Dictionary<IRange, RangeContents>();
        /// <summary>
        /// Set when an edit ends and cleared by the next selection change, so only the first move
        /// after an edit can be cancelled.
        /// </summary>
        private IRange cellBeingEdited;
        /// <summary>
        /// Re-entrancy guard for inserting a single ingredient; being static, it is shared by every
        /// PreviewPane instance.
        /// </summary>
        private static bool insertingOneIngredient;
        /// <summary>
        /// Kept so the toggle handler can rewrite this item's header after it flips the calculation
        /// mode.
        /// </summary>
        private MenuItem _toggleAutoRecalcMenuItem;

        public PreviewPane()
        {
            InitializeComponent();

            SpreadsheetGear.Windows.Controls.WorkbookView wv = MainWorkbookView;
            ItemCollection menuItems = wv.ContextMenu.Items;
            // Walks the menu backwards so RemoveAt does not shift the indexes of items that have
            // not been checked yet.
            for (int i = menuItems.Count - 1; i >= 0; i--)
            {
                MenuItem clickedMenu = menuItems[i] as MenuItem;
                if (clickedMenu != null)
                {
                    // Items are matched by header text, so a renamed built-in item would no longer
                    // be removed or relabelled.
                    switch (clickedMenu.Header.ToString())
                    {
                        case "Hyperlink...":
                        case "SpreadsheetGear...":
                        case "Workbook Explorer...":
                        case "Workbook Designer...":
                            menuItems.RemoveAt(i);
                            break;
                        case "Range Explorer...":
                            clickedMenu.Header = "Format cells...";
                            break;
                        default:
                            break;
                    }
                }
            }
            menuItems.Add(pasteLinkMenuItem());
            menuItems.Add(recalculateMenuItem());
            // The header is set from the calculation mode at construction time; the method returns
            // null when there is no active workbook set.
            _toggleAutoRecalcMenuItem = toggleManualAutomaticRecalcItem(WorkbookView.ActiveWorkbookSet);
            menuItems.Add(_toggleAutoRecalcMenuItem);
            menuItems.Add(formatterMenuItem());
            menuItems.Add(advancedEditMenuItem());
            menuItems.Add(traceErrorMenuItem());

            // Every selection change rebuilds the previousContents snapshot.
            WorkbookView.RangeSelectionChanged += WorkbookView_RangeSelectionChanged;
        }

        private MenuItem traceErrorMenuItem()
        {
            MenuItem newMenuItem = new MenuItem() { Header = "Trace error..." };
            newMenuItem.Click += traceErrorCommand;
            return newMenuItem;
        }

        /// <summary>
        /// Also reached from Ctrl+E with null arguments, so it must not use sender or e.
        /// </summary>
        private void traceErrorCommand(object sender, RoutedEventArgs e)
        {
            updateMainWindowTitle("Searching for root error");
            // The wait cursor overrides the cursor for the whole application until it is reset to
            // null after the trace.
            Mouse.OverrideCursor = Cursors.Wait;
            new Commands.TraceError(ssPreviewVM?.Project, (DataContext as SpreadsheetPreviewViewModel)?.MainWindow).Execute(WorkbookView.ActiveCell);
            Mouse.OverrideCursor = null;
            updateMainWindowTitle("");
        }

        private void updateMainWindowTitle(string v)
        {
            // Does nothing when the DataContext is not a SpreadsheetPreviewViewModel or it has no
            // main window.
            MainWindowViewModel main = (DataContext as SpreadsheetPreviewViewModel)?.MainWindow;
            if( main != null)
            {
                main.Title = v;
            } 
        }

        private MenuItem advancedEditMenuItem()
        {
            MenuItem newMenuItem = new MenuItem() {Header = "Show advanced editor..."};
            newMenuItem.Click += showWorkbookDesignerCommand;
            return newMenuItem;
        }

        private void showWorkbookDesignerCommand(object sender, RoutedEventArgs e)
        {
            // Closing the existing designer first keeps _designer pointing at the only designer
            // this pane opened.
            _designer?.Close();
            _designer = new WorkbookDesigner(WorkbookView.ActiveWorkbookSet)
                {
                    Text = "Calmeto advanced preview editor"
                };
            _designer.FormClosing += _designer_FormClosing;
            _designer.Show();
        }

        private void _designer_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // Closing the designer leaves the workbook set in manual calculation, whatever mode
            // was chosen inside it.
            IWorkbookSet workbookSet = WorkbookView.ActiveWorkbookSet;
            if (workbookSet != null)
            {
                // Calculation is changed only while the workbook set's lock is held, and finally
                // releases the lock even if setting it throws.
                workbookSet.GetLock();
                try
                {
                    workbookSet.Calculation = Calculation.Manual;
                }
                finally
                {
                    workbookSet.ReleaseLock();
                }
            }
        }

        private MenuItem formatterMenuItem()
        {
            MenuItem newMenuItem = new MenuItem() {Header = "Show formatter..."};
            newMenuItem.Click += showWorkbookFormatterCommand;
            return newMenuItem;
        }

        private void showWorkbookFormatterCommand(object sender, RoutedEventArgs e)
        {
            // A new explorer window is opened on each click, and no reference to it is kept.
            var we = new WorkbookExplorer(WorkbookView.ActiveWorkbookSet)
                {
                    Text = "Format, add and remove cells, sheets and named ranges"
                };
            we.Show();
        }

        private MenuItem toggleManualAutomaticRecalcItem(IWorkbookSet workbookSet)
        {
            // The header text states the mode a click will switch to, not the current mode.
            MenuItem nmi = new MenuItem();
            if (workbookSet == null)
            {
                return null;
            }
            try
            {
                workbookSet.GetLock();
                nmi.Header = workbookSet.Calculation == Calculation.Manual ? "Switch to auto recalc" : "Switch to manual recalc";
            }
            finally
            {
                workbookSet.ReleaseLock();
            }
            nmi.Click += toggleManualRecalcCommand;
            return nmi;
        }

        /// <summary>
        /// Flips between manual and automatic calculation under the workbook set's lock and keeps
        /// the menu header in step with the new mode.
        /// </summary>
        private void toggleManualRecalcCommand(object sender, RoutedEventArgs e)
        {
            IWorkbookSet workbookSet = WorkbookView.ActiveWorkbookSet;
            if (workbookSet == null)
            {
                return;
            }
            try
            {
                workbookSet.GetLock();
                if (workbookSet.Calculation == Calculation.Manual)
                {
                    workbookSet.Calculation = Calculation.Automatic;
                    _toggleAutoRecalcMenuItem.Header = "Switch to manual recalc";
                }
                else
                {
                    workbookSet.Calculation = Calculation.Manual;
                    _toggleAutoRecalcMenuItem.Header = "Switch to auto recalc";
                }
            }
            finally
            {
                workbookSet.ReleaseLock();
            }
        }

        private MenuItem recalculateMenuItem()
        {
            MenuItem newMenuItem = new MenuItem() {Header = "Calculate now"};
            newMenuItem.Click += recalculateCommand;
            return newMenuItem;
        }

        private void recalculateCommand(object sender, RoutedEventArgs e)
        {
            // Forces a full recalculation, which is the only way to update results while
            // calculation is manual.
            WorkbookView.ActiveWorkbookSet.Calculate();
        }

        private MenuItem pasteLinkMenuItem()
        {
            MenuItem newMenuItem = new MenuItem() {Header = "Paste Link"};
            newMenuItem.Click += Res_Click;
            return newMenuItem;
        }

        /// <summary>
        /// Links only when the clipboard holds SpreadsheetGear data and the grid's command manager
        /// is the intercepting kind that remembers the last copied range.
        /// </summary>
        private void Res_Click(object sender, RoutedEventArgs e)
        {
            if (ClipboardLinker.ClipboardLinker.ClipBoardContainsSSGear())
            {
                if (WorkbookView.ActiveCommandManager is CommandManagerInterceptCopy cmic)
                {
                    processSSGearLink(cmic.LastRangeCopied, WorkbookView.ActiveCell);
                }
            }
        }

        /// <summary>
        /// Writes a formula referring to the copied range, for example sheet Inputs with address
        /// $B$3 gives "= 'Inputs'!$B$3"; quoting the sheet name keeps names with spaces valid.
        /// </summary>
        private void processSSGearLink(IRange lastCellCopied, IRange activeCell)
        {
            string refersTo = "\'" + lastCellCopied.Worksheet.Name + "\'!" + lastCellCopied.Address;
            if (!string.IsNullOrEmpty(refersTo))
            {
                activeCell.Formula = "= " + refersTo;
            }
        }

        /// <summary>
        /// Rebuilds previousContents from the new selection; above 5000 cells the map is left empty
        /// and only a telemetry issue is filed.
        /// </summary>
        private void WorkbookView_RangeSelectionChanged(object sender, RangeSelectionChangedEventArgs e)
        {
            previousContents.Clear();
            if (e.RangeSelection != null && e.RangeSelection.CellCount > 5000)
            {
                Telemetry.SubmitIssue(
                    "Not tracking previous contents since user selected " + e.RangeSelection.CellCount + " cells");
                return;
            }
            if (e.RangeSelection != null)
            {
                foreach (IRange cell in e.RangeSelection.Cells)
                {
                    previousContents.Add(cell, new RangeContents(cell));
                }
            }
        }

        /// <summary>
        /// When the option to move down after Enter is off, cancels the first selection change
        /// after an edit so the cursor stays on the edited cell.
        /// </summary>
        private void WorkbookView_RangeSelectionChanging(object sender, RangeSelectionChangingEventArgs e)
        {
            if (!ModelMakerOptions.MoveDownAfterEnter && cellBeingEdited != null)
            {
                e.Cancel = true;
                cellBeingEdited = null;
            }
        }

        private bool downPressed => Keyboard.IsKeyDown(Key.Down);

        /// <summary>
        /// Records the edited cell for WorkbookView_RangeSelectionChanging before passing the event
        /// to the view model.
        /// </summary>
        private void WorkbookView_CellEndEdit(object sender, CellEndEditEventArgs e)
        {
            cellBeingEdited = e.ActiveCell;
            ssPreviewVM?.OnCellEndEdit(e);
        }

        private PreviewEnhancedEdit EnhancedEditor => ssPreviewVM?.EnhancedEditor;

        /// <summary>
        /// Shift+F2 opens the enhanced editor on the active cell; of all other keys only F9 is
        /// acted on.
        /// </summary>
        private void WorkbookView_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F2 && shiftPressed)
            {
                EnhancedEditor?.OnEnhancedCellEdit(e, WorkbookView.ActiveCell);
            }

            if (e.Key != Key.F9)
            {
                return;
            }

            previewValidateOrBuild(e);
        }

        private static bool hasDropDown(IRange activeCell) => activeCell.HasValidation && activeCell.Validation.InCellDropdown;

        private static bool altPressed => Keyboard.IsKeyDown(Key.LeftAlt) || Keyboard.IsKeyDown(Key.RightAlt);

        private static bool goToPrecedent(string precedentName, MainWindowViewModel mainWindowViewModel)
        {
            if (string.IsNullOrEmpty(precedentName) || mainWindowViewModel == null)
            {
                return false;
            }

            return mainWindowViewModel.FocusOn(precedentName);
        }

        /// <summary>
        /// F9 runs a preview, Shift+F9 validates and Ctrl+Shift+F9 sends to Excel; Ctrl+F9 without
        /// Shift also previews, because Shift is checked first.
        /// </summary>
        private void previewValidateOrBuild(KeyEventArgs e)
        {
            bool shiftKeyShowsDiagnostics = shiftPressed;
            bool sendingToExcel = ctrlPressed;

                //ensure SG Workbook is up to date
            WorkbookView.ActiveWorkbookSet.Calculate();

            // Marking the key handled stops the grid from also acting on F9.
            e.Handled = true;
            IModelMakerBridgeService cmdService = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();
            if (shiftKeyShowsDiagnostics)
            {
                if (sendingToExcel)
                {
                    runCommand(cmdService, "SendToExcelCommand");
                }
                else
                {
                    runCommand(cmdService, "ValidateCommand");
                }
            }
            else
            {
                runCommand(cmdService, "PreviewCommand");
            }
        }

        /// <summary>
        /// Looks the command up by name through the bridge service and runs it with a null
        /// parameter.
        /// </summary>
        private static void runCommand(IModelMakerBridgeService cmdService, string commandName)
        {
            cmdService.CreateCommand(commandName).Execute(null);
        }

        private static bool ctrlPressed => Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl);

        private static bool shiftPressed => Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift);

        private void MainWorkbookView_CellBeginEdit(object sender, CellBeginEditEventArgs e)
        {
            ssPreviewVM?.OnCellBeginEdit(e, MainWorkbookView.ActiveCell);
        }

        /// <summary>
        /// Reads the DataContext as the preview view model, filing a telemetry issue and returning
        /// null when no DataContext has been set.
        /// </summary>
        private SpreadsheetPreviewViewModel ssPreviewVM
        {
            get
            {
                SpreadsheetPreviewViewModel retVal = (SpreadsheetPreviewViewModel)DataContext;
                if (retVal == null)
                {
                    if (DataContext == null)
                    {
                        Telemetry.SubmitIssue("No data context for the preview window");
                        return retVal;
                    }

                    Telemetry.SubmitIssue("The data context for the preview was not of the expected type. It was " +
                                               DataContext.GetType());
                }

                return retVal;
            }
        }


        private void MainFormulaBar_TextInput(object sender, TextCompositionEventArgs e)
        {

        }

        private void MainFormulaBar_PreviewTextInput(object sender, TextCompositionEventArgs e)
        {
        }

        /// <summary>
        /// These members satisfy ISpreadsheetPreviewHost; WorkbookView is the same control as
        /// MainWorkbookView, which the rest of this class also goes through.
        /// </summary>
        public SpreadsheetHostKind HostKind => SpreadsheetHostKind.Embedded;

        public SpreadsheetGear.Windows.Controls.WorkbookView WorkbookView => MainWorkbookView;

        public SpreadsheetGear.Windows.Controls.FormulaBar FormulaBar => MainFormulaBar;

        private void MainWorkbookView_KeyDown(object sender, KeyEventArgs e)
        {
            // Alt+Down on a cell with an in-cell dropdown opens that list; on any other cell it
            // inserts a dropdown of the project's equation nodes.
            if (downPressed && altPressed)
            {
                if (hasDropDown(WorkbookView.ActiveCell))
                {
                    PreviewEnhancedEdit.OpenDropDown(MainWorkbookView, WorkbookView.ActiveCell);
                }
                else
                {
                    EnhancedEditor?.InsertDropdownListOfLineItems(ssPreviewVM?.Project.EquationNodes(), WorkbookView);
                }
            }

            // Ctrl with the Oem4 key (the bracket key on a US layout) follows the first cell
            // reference in the active cell's formula.
            if (e.Key == Key.Oem4 && ctrlPressed)
            {
                IRange activeCell = WorkbookView.ActiveCell;
                if (activeCell == null)
                {
                    return;
                }

                string cellFormula = activeCell.Formula;
                // Only formulas starting with "=" are parsed; constants and empty cells are
                // ignored.
                if (string.IsNullOrEmpty(cellFormula) || !cellFormula.StartsWith("="))
                {
                    return;
                }
                else
                {
                    ParseTreeNode parseTree = ExcelFormulaParser.Parse(cellFormula);
                    // Finds the first Cell node in depth-first order, then climbs to its enclosing
                    // Reference node, which also holds any sheet prefix.
                    ParseTreeNode refnode = findAbove(findDepthFirst(parseTree, "Cell"), parseTree, "Reference");
                    //if no reference node return as Active Cell contains no reference to other worksheets or within the same worksheet
                    if (refnode == null) return;
                    var sheetName = "";
                    string addr = extractAddressFromReference(refnode, ref sheetName);
                    if (StringExtensions.IsNullOrWhiteSpace(addr))
                    {
                        return;
                    }

                    // The current cell goes into history before moving, so it can be returned to.
                    CellHistory.AddHistoryItem(activeCell);


                    if (!String.IsNullOrEmpty(sheetName))
                    {
                        //navigate to our sheet
                        IWorksheet worksheet = WorkbookView.ActiveWorkbook.Worksheets[sheetName];
                        // Only a visible sheet is activated; a hidden one just produces a message.
                        if (worksheet.Visible == SheetVisibility.Visible)
                        {
                            WorkbookView.ActiveWorkbookWindowInfo.ActiveWorksheet = worksheet;
                        }
                        else
                        {
                            MessageBox.Show(sheetName + " is not visible and so you cannot go to it.", "Calmeto");
                        }
                    }

                    //navigate to our cell
                    RowAndColFromCellRef r = new RowAndColFromCellRef(addr);
                    // The cell is looked up on the active worksheet, so it lands on the referenced
                    // sheet only when the switch above took place.
                    var actSheet = WorkbookView.ActiveWorkbook.ActiveWorksheet;
                    IWorksheetWindowInfo i = actSheet.WindowInfo;
                    // Scrolls so the target is the top-left visible cell; one is subtracted
                    // because ScrollRow and ScrollColumn are zero-based.
                    i.ScrollRow = r.Row - 1;
                    i.ScrollColumn = r.Column - 1;
                    IRange cell = actSheet.Range[addr];
                    cell.Activate();
                }
            }
            else if (e.Key == Key.D0 && ctrlPressed)
            {

                var activeCell = WorkbookView.ActiveCell;
                if (activeCell == null)
                {
                    return;
                }

                // Reads the input name in the same row; e.g. with InputNameColumn 2 and the active
                // cell in column D (index 3), the offset is 2 - 1 - 3 = -2, which lands on column
                // B.
                string currentChoice = activeCell.Offset(0, ModelMakerOptions.Instance.InputNameColumn - 1 - activeCell.Column).Text;
                var bringedIntoFocus = goToPrecedent(currentChoice,
                    (DataContext as SpreadsheetPreviewViewModel)?.MainWindow);

                if (!bringedIntoFocus)
                {
                    MessageBox.Show($"Could not find {currentChoice} in the model. " +
                                        "If you are sure it exists, try running validation (Shift+F9) " +
                                        "as the model may have become corrupted.");
                }
                // Marked handled even when the lookup fails, so the grid ignores Ctrl+0.
                e.Handled = true;
            }
            else if (e.Key == Key.E && ctrlPressed)
            {
                traceErrorCommand(this, null);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Turns a formula's sheet prefix into a bare sheet name: with one child the "!" is trimmed
        /// from both ends, e.g. "Sheet1!" gives "Sheet1"; with two, apostrophes and "!" are trimmed
        /// from the end of the second child's text; any other count gives "".
        /// </summary>
        private static string getSheetFromPrefixNode(ParseTreeNode prefixNode)
        {
            switch (prefixNode.ChildNodes.Count)
            {
                case 1:
                    return prefixNode.ChildNodes[0].Token.Text.Trim(Convert.ToChar("!"));
                case 2:
                    return prefixNode.ChildNodes[1].Token.Text.TrimEnd(Convert.ToChar("\'"), Convert.ToChar("!"));
                default:
                    return "";
            }
        }

        /// <summary>
        /// Climbs from pNode towards root until a node of the requested type is found; it returns
        /// pNode itself if that already matches, and null once the climb goes past the root.
        /// </summary>
        private ParseTreeNode findAbove(ParseTreeNode pNode, ParseTreeNode root, string reference) //search 'reference' going up in the parsetree given a node and its root
        {

            if (pNode == null)
            {
                return null;
            }

            if (pNode.Type() == reference)
            {
                return pNode;
            }
            // Parent takes the root because it finds the parent by searching down from the root,
            // so each step costs a walk of the tree.
            return findAbove(pNode.Parent(root), root, reference);
        }

        /// <summary>
        /// Returns the address text of a Reference node and sets sht to its sheet name, or to ""
        /// when the reference has no prefix.
        /// </summary>
        private string extractAddressFromReference(ParseTreeNode parseNode, ref string sht)
        {
            // Callers must pass a node of type Reference, as findAbove returns.
            if (parseNode.Type() != "Reference")
            {
                throw new ArgumentOutOfRangeException();
            }

            ParseTreeNode firstChild;
            try
            {
                firstChild = parseNode.ChildNodes[0];
            }
            catch (KeyNotFoundException)
            {
                Telemetry.SubmitIssue(
                    "Could not find a child node of this " + parseNode.Token.Text);
                throw;
            }

            // A Prefix child means a sheet-qualified reference whose address sits under the second
            // child; a Cell child is a plain local reference; any other kind, such as a named
            // range, gives "".
            switch (firstChild.Type())
            {
                case "Prefix":
                    ParseTreeNode prefixNode = firstChild;
                    sht = getSheetFromPrefixNode(prefixNode);
                    // An unreadable prefix makes the whole address empty, which the caller treats
                    // as nothing to follow.
                    if (string.IsNullOrEmpty(sht))
                    {
                        return "";
                    }

                    ParseTreeNode node;
                    try
                    {
                        node = parseNode.ChildNodes[1].ChildNodes[0];
                    }
                    catch (KeyNotFoundException)
                    {
                        Telemetry.SubmitIssue(
                            "Could not find a grandchild node of this " + parseNode.Token.Text);
                        return "";
                    }
                    return node.Token.Text;
                case "Cell":
                    sht = "";
                    ParseTreeNode node1;
                    try
                    {
                        node1 = firstChild.ChildNodes[0];
                    }
                    catch (KeyNotFoundException)
                    {
                        Telemetry.SubmitIssue(
                            "Could not find a grandchild node of this " + parseNode.Token.Text);
                        return "";
                    }
                    return node1.Token.Text;
                default:
                    return "";
            }
        }

        /// <summary>
        /// Pre-order search that returns the first match from the left, so "=A1+Sheet2!B2" yields
        /// the node for A1.
        /// </summary>
        private ParseTreeNode findDepthFirst(ParseTreeNode root, string desiredType)
        {
            if (root.Type() == desiredType)
            {
                return root;
            }

            if (root.ChildNodes == null)
            {
                return null;
            }

            foreach (ParseTreeNode p in root.ChildNodes)
            {
                var retNode = findDepthFirst(p, desiredType);
                if (retNode != null)
                {
                    return retNode;
                }
            }
            return null;
        }

        /// <summary>
        /// Routes cell changes: a non-empty value in a dropdown cell becomes an ingredient
        /// insertion, and a cell left without a formula is reported as cleared, together with its
        /// snapshot.
        /// </summary>
        private void MainWorkbookView_RangeChanged(object sender, RangeChangedEventArgs e)
        {
            // Changes raised while an ingredient is being inserted are ignored, so that insertion
            // cannot start another one.
            if (insertingOneIngredient)
            {
                return;
            }

            if (e.Range.HasValidation && e.Range.Validation.InCellDropdown && !string.IsNullOrEmpty(e.Range.Text))
            {
                insertingOneIngredient = true;
                try
                {
                    EnhancedEditor?.InsertOneIngredient(e.Range);
                }
                finally
                {
                    // Resetting in finally keeps a failed insertion from leaving every later
                    // change ignored.
                    insertingOneIngredient = false;
                }
            }
            else if (string.IsNullOrEmpty(e.Range.Formula))
            {
                // Cells that were outside the snapshot, such as cells in a selection of over 5000,
                // have no previous contents and only raise telemetry.
                if (previousContents.ContainsKey(e.Range))
                {
                    RangeContents rc = previousContents[e.Range];
                    ssPreviewVM?.OnEnhancedCellClear(e.Range, rc);
                }
                else
                {
                    Telemetry.SubmitIssue("Could not find the previous contents of " +
                                               e.Range.GetAddress(true, true, ReferenceStyle.A1, true, null) +
                                               " when user cleared it");
                }
            }
        }

        /// <summary>
        /// Shows the selection's cell count and the sum of its numeric cells in the status bar;
        /// e.g. cells holding 2, "x" and 3.5 show Count: 3 and Sum: 5.5.
        /// </summary>
        private void MainWorkbookView_RangeSelectionChanged(object sender, RangeSelectionChangedEventArgs e)
        {
            //CellCount is 2,100,000 before anything is selected, or if the mouse has left the grid. (A grid is 1 million rows and 63 columns)
            //We removed the other case which was CellCount > 0 if (SelectionType == SpreadsheetGear.Windows.Controls.RangeSelectionType.Cell)
            //because we do want to capture the case where someone has selected an entire row or column. So we removed that condition.
            if (e.RangeSelection.CellCount > 0 && e.RangeSelection.CellCount < 2100000)
            {
                MainStatusBarCellCount.Text = $"Count: {e.RangeSelection.CellCount}";

                bool sumHasValues = false;
                double sum = 0;
                foreach (IRange cell in e.RangeSelection.Cells)
                {
                    // Only cells whose value type is Number are summed; text, blanks and errors
                    // are skipped.
                    if (cell.ValueType == SpreadsheetGear.ValueType.Number)
                    {
                        sum += (double) cell.Value;
                        sumHasValues = true;
                    }
                }

                // With no numeric cell at all the sum is left blank rather than shown as 0.
                if (sumHasValues)
                {
                    MainStatusBarCellSum.Text = $"Sum: {sum}";
                }
                else
                {
                    MainStatusBarCellSum.Text = string.Empty;
                }
            }
            else
            {
                MainStatusBarCellCount.Text = string.Empty;
                MainStatusBarCellSum.Text = string.Empty;
            }
        }
    }

}
