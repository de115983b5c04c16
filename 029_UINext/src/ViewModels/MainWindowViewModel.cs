/*
 * Acts as the main window's view model: it builds every menu and toolbar command, holds the
 * formula bar state, the validation problems list and the cut/paste cache, and switches the
 * central view between the Kanban, diagram and focus child view models. The constructor stores the
 * project and screen proxy, subscribes to selection and formula events, and watches Dirty,
 * FilePath and ProblemsFound through a weak watcher. It then creates the commands before the flag,
 * index and discount view models that take them, and sets Kanban mode last. Selection changes flow
 * through UpdateFormulaBarEnabled into FormulaBarEnabled, which loads the selected node's formula
 * into FormulaDocument; an edit then runs through BeginEditEquation and ends through
 * AcceptEquation, CancelEquation or IsEditingEquation turning false. Caret moves in the formula
 * editor feed OnCaretPositionChanged, which finds the enclosing function and fills the help bar
 * text and link.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using SpreadsheetGear;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Threading;
using Commands;
using UINext.Compatibility;
using UINext.Helpers;
using UINext.Services.VmServiceProvider;
using UINext.Views;
using UINext.Views.Windows;
using CommandManager = System.Windows.Input.CommandManager;
using Cursors = System.Windows.Input.Cursors;
using MessageBox = System.Windows.Forms.MessageBox;
using Mouse = System.Windows.Input.Mouse;

namespace UINext.ViewModels
{
    public class MainWindowViewModel : ViewModelBase, Services.VmServiceProvider.IMainWindowVmServiceProvider, IDisposable
    {
        private string _formulaHelpURL;
        private bool _onLineHelpAvailable;
        private bool _allowMoveAwayFromFormulaBar;
        /// <summary>
        /// Snapshot of the selection taken by a cut. While it is non-null, a paste moves these
        /// nodes instead of running the bridge paste command, and every node in it carries
        /// IsBeingCut.
        /// </summary>
        private IList<INode> cutCache;
        /// <summary>
        /// Static, so one value is shared by every instance of this view model; BeginEditEquation
        /// reads and writes it around the period-number warning.
        /// </summary>
        private static bool shownPeriodNumberMessage;
        /// <summary>
        /// Factory for the undo history window; OpenUndoHistoryMonitor does nothing while it is
        /// null.
        /// </summary>
        public Func<IWindow> CreateUndoHistoryWindow;
        /// <summary>
        /// Source of ViewerMode and of the time settings dialog; a null proxy means full mode.
        /// </summary>
        public IMainScreenProxy mainScreenProxy;
        private IProject project;
        private ReportsControlViewModel reportsControlViewModel;
        private ViewMode currentViewMode;
        private bool _isPreviewOn;
        private bool formulaBarEnabled;
        /// <summary>
        /// Node whose formula the bar is editing. FormulaBarEnabled sets it from the first selected
        /// item when enabled and clears it when disabled, and AcceptEquation needs it non-null
        /// before it does anything.
        /// </summary>
        private IEquationNode nodeWithEqnBeingEdited;
        private ICSharpCode.AvalonEdit.Document.TextDocument formulaDocument;
        private bool isEditingEquation;
        private FlagsViewModel flags;
        private IndexViewModel indices;
        private DiscountViewModel discounts;
        private MainToolBarViewModel mainToolBar;
        /// <summary>
        /// Kept in a field so the watcher created in the constructor stays referenced for as long
        /// as this view model is.
        /// </summary>
        private WeakPropertyWatcher<IProject> _propertyWatcher;
        private List<IStyle> _reportHeadingFormats;
        private const string _sumOfAboveText = "Sum of items above it on each report";
        private const string _reportHeaderText = "Report header";
        private const string _reporSubtHeaderText = "Report subheader";

        /// <summary>
        /// Runs on each caret move in the formula editor. An empty result from
        /// nearestFunctionToClick clears both the help text and the link; otherwise the text is
        /// built from the whole list and the link from entry 0 alone, which is always the function
        /// name.
        /// </summary>
        public void OnCaretPositionChanged(ICSharpCode.AvalonEdit.TextEditor textEditor)
        {
            List<string> possibles = nearestFunctionToClick(textEditor);

            if (!possibles.Any())
            {
                FormulaHelpText = "";
                FormulaHelpURL = "";
                return;
            }

            FormulaHelpText = FunctionHelpFor(possibles);
            FormulaHelpURL = HelpURLForFunction(possibles[0]);
        }

        internal string FormulaHelpURL
        {
          get => _formulaHelpURL;
          set
          {
            // Set before the URL is stored, so an empty or null link marks online help unavailable
            // and any other link marks it available.
            OnlineHelpAvailable = !string.IsNullOrEmpty(value);
            Set(ref _formulaHelpURL, value);
          }
        }

        private string _formulaHelpText = "";

        public ICommand ShowFunctionOnlineHelpCommand { get; private set; }

        public string FormulaHelpText
        {
            get => _formulaHelpText; 
            set
            {
                // An empty value hides the bar by setting it to null rather than false and returns
                // before Set, so the stored text is not replaced; any other value shows the bar
                // and is stored.
                if (string.IsNullOrEmpty(value))
                {
                    ShowFormulaHelpBar = null;
                    return;
                }
                else
                {
                    ShowFormulaHelpBar = true;
                }
              
                Set(ref _formulaHelpText, value);
            }
        }

        /// <summary>
        /// Three states: false at start, true while help text is shown, null once help has been
        /// cleared.
        /// </summary>
        private bool? _showFormulaHelpBar = false;
        public bool? ShowFormulaHelpBar { 
            get  => _showFormulaHelpBar; 
            set { Set(ref _showFormulaHelpBar, value); } 
        }

        /// <summary>
        /// Returns either an empty list or the enclosing function's name followed by up to two
        /// argument strings: for SUMOVER, MAXOVER, MINOVER and MEANOVER the variable after the
        /// function, and for LOOKUP also the string after that, so the list never holds more than
        /// three entries.
        /// </summary>
        public List<string> nearestFunctionToClick(ICSharpCode.AvalonEdit.TextEditor mainTextEditor)
        {
            ICSharpCode.AvalonEdit.Editing.TextArea textArea = mainTextEditor.TextArea;

            // Only the highlighted sections to the left of the caret are used as context; none
            // means the caret sits before any token and no help applies.
            List< ICSharpCode.AvalonEdit.Highlighting.HighlightedSection> highlightedSectionsBeforeCaret = FormulaBarContext.SectionsToLeft(textArea);
            if (!highlightedSectionsBeforeCaret.Any())
            {
                return new List<string>();
            }

            // A result of -1 means the caret is not inside any function call.
            int indexOfFnInHeirarchy = FormulaBarContext.IndexOfCurrentFunction(textArea, highlightedSectionsBeforeCaret);
            if (indexOfFnInHeirarchy == -1)
            {
                return new List<string>();
            }

            List<string> toFindForFunctions = new List<string>();

            // The text of the section at the found index becomes entry 0 of the result and the key
            // that FunctionHelpFor and HelpURLForFunction look up.
            String fnThatStartsEarliest = FormulaBarContext.getTextAtOffset(highlightedSectionsBeforeCaret[indexOfFnInHeirarchy], textArea);

            toFindForFunctions.Add(fnThatStartsEarliest);

            string thingVaried;

            // Functions not listed here get no argument entries, so only their general syntax help
            // is shown.
            switch (fnThatStartsEarliest)
            {
              case "SUMOVER":
              case "MAXOVER":
              case "MINOVER":
              case "MEANOVER":
                thingVaried = FormulaBarContext.GetVarAfter(highlightedSectionsBeforeCaret, textArea, indexOfFnInHeirarchy);
                if (!string.IsNullOrEmpty(thingVaried))
                    toFindForFunctions.Add(thingVaried);
                break;

              case "LOOKUP":
                thingVaried = FormulaBarContext.GetVarAfter(highlightedSectionsBeforeCaret, textArea, indexOfFnInHeirarchy);
                if (!string.IsNullOrEmpty(thingVaried))
                {
                  toFindForFunctions.Add(thingVaried);
                }
                // Each LOOKUP part is added only when non-empty, so with no variable but a string
                // the string lands at index 1, where FunctionHelpFor looks it up as a variable
                // name.
                string element = FormulaBarContext.GetStringAfter(highlightedSectionsBeforeCaret, textArea, indexOfFnInHeirarchy);
                if (!string.IsNullOrEmpty(element))
                    toFindForFunctions.Add(element);
                break;

              }

            return toFindForFunctions;
        }

        /// <summary>
        /// Builds the help text from the list made by nearestFunctionToClick. An unknown function
        /// name gives an empty string. Otherwise the syntax help comes first; if entry 1 names a
        /// project node, a line about its dimensions follows; and only when there are exactly three
        /// entries and that node was found, its element list ends the text. For example LOOKUP,
        /// [Sales] and a quoted Region give syntax, then Sales' dimensions, then Region's elements.
        /// </summary>
        public string FunctionHelpFor( List<string> fn)
        {
            SortedDictionary<string, Functions.FunctionInfo> functions = Functions.FunctionsInfo.Functions;

            if (functions.ContainsKey( fn[0]))
            {
                StringBuilder rv = new StringBuilder();
              Functions.FunctionInfo fnInfo = functions[fn[0]];
                rv.AppendLine(fnInfo.SyntaxHelp);

              IEquationNode item = null; 

                if(fn.Count > 1)
                {
                  item = varArrays(fn[1]);
                  if(item != null)
                  {
                    rv.AppendLine(varHelpText(fnInfo, item));
                  }
                }

                if( fn.Count==3 && item != null)
                {
                  rv.AppendLine(arrayElems(item, fn[2]));
                }

                return rv.ToString();
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Membership is tested with arrayName exactly as passed, quotes included, while the
        /// dimension is then read by the name with double quotes trimmed. A node without
        /// dimensions, or without that name, yields an empty string.
        /// </summary>
        private string arrayElems(IEquationNode node, string arrayName)
        {
            if(!node.HasDimensions || !node.Dimensions.Contains(arrayName))
                return "";

            string arrayNameShort = arrayName.Trim(new[] { '\"' });

            return arrayNameShort + " has the following elements: '" + node.Dimensions[arrayNameShort].Elements + "'";
        }

        /// <summary>
        /// Strips a leading '[' and a trailing ']', so "[Sales]" is looked up as "Sales"; the
        /// lookup result is null when no node has that name, and callers then skip the dimension
        /// lines.
        /// </summary>
        private IEquationNode varArrays(string v)
        {
            return Project.FindEqnNodeByName(v.TrimStart(new[] { '[' }).TrimEnd(new[] { ']' }));
        }

        /// <summary>
        /// For LOOKUP, each of the node's dimensions yields one line through variesByTextOneDim;
        /// other functions get one line naming the dimension collection. A node with no dimensions
        /// gets a line suggesting a preview rerun, because its dimension data comes from the last
        /// preview.
        /// </summary>
        private string varHelpText(Functions.FunctionInfo fnInfo, IEquationNode item)
        {
            if (item == null)
                return "";

            if(item.HasDimensions)
            {
                if (fnInfo.Name == "LOOKUP")
                {
                  StringBuilder rv = new StringBuilder();

                  foreach (MMDimension d in item.Dimensions)
                  {
                    rv.AppendLine(variesByTextOneDim(item, d));
                  }

                  return rv.ToString();
                }
                else
                {
                    return item.Name + " varies by '" + item.Dimensions + "'";
                }
            }
            else
            {
                return item.Name + " does not appear to vary over any array. You may want to rerun the preview to update the model.";
            }
        }

        /// <summary>
        /// Builds the line from the node's first dimension, item.Dimensions[0], naming it and
        /// listing its elements.
        /// </summary>
        private string variesByTextOneDim(IEquationNode item, MMDimension mMDimension)
        {
            return item.Name + " varies by '" + item.Dimensions[0].Name + "', which has these elements: " + item.Dimensions[0].Elements;
        }

        /// <summary>
        /// Returns the help link registered for the function, or an empty string for unknown names,
        /// which through FormulaHelpURL also marks online help unavailable.
        /// </summary>
        public string HelpURLForFunction( string fn)
        {
            SortedDictionary<string, Functions.FunctionInfo> functions = Functions.FunctionsInfo.Functions;
            if (functions.ContainsKey( fn ))
                return functions[fn].HelpURL;
            else
                return "";
        }

        public bool OnlineHelpAvailable
        {
            get
            {
                return _onLineHelpAvailable;
            }
            set
            {
                Set(ref _onLineHelpAvailable, value);
            }
        }

        /// <summary>
        /// For unit testing mainly!
        /// Should be only for the top IWindow
        /// </summary>
        public void MakeProjectClean()
        {
            Project.Dirty = false;
        }

        public void TurnOffRecoveryBackup()
        {
            // Null-conditional, so this does nothing before a project is assigned.
            Project?.closeRecoveryBackupifExists();
        }

        /// <summary>
        /// Selects the named node in whichever view is showing; an unknown name returns silently.
        /// In Kanban mode the tab index chooses the Kanban or diagram path, and exceptions there
        /// are swallowed so a failed selection just leaves the view as it was; any index other than
        /// 0 or 1 throws. In focus mode the focus view is asked to focus on the node.
        /// </summary>
        public void FindWhereClicked(string name)
        {
            IEquationNode eqnNodeByName = Project.FindEqnNodeByName(name);
            if (eqnNodeByName == null)
                return;
            if (CurrentViewMode == ViewMode.Kanban)
            {
                switch (MainViewSelectionIndex)
                {
                    case 0: //Kanban
                        try
                        {
                            // The node is brought into view with groups unfolded before the
                            // selection changes; all items are deselected and then only this node
                            // is marked selected.
                            BringIntoViewOnKanBan(eqnNodeByName, true);
                            Project.Selection.DeselectAllItems(false);
                        eqnNodeByName.Selected = true;
                        }
                        catch(Exception)
                        {
                            
                        }
                        break;
                    case 1: // Diagram
                        try
                        {
                            Project.Selection.DeselectAllItems(false);
                        eqnNodeByName.Selected = true;
                            // The diagram is refreshed explicitly after its selection changes, as
                            // FocusOn also does.
                            DiagramViewModel?.Refresh();
                        }
                        catch (Exception)
                        {

                        }
                        break;
                default:
                    throw new InvalidOperationException("MainViewSelectionIndex cannot be " + MainViewSelectionIndex);
            }
            }
                if(CurrentViewMode==ViewMode.Focus)
            {
                if(ChildViewModel is FocusViewViewModel focusView)
                {
                  focusView.FocusIEquationNode(eqnNodeByName);
                }
            }
        }

        public void Set_SpreadsheetPreview_IsEmbedded(bool isEmbedded)
        {
            SpreadsheetPreviewViewModel.IsEmbedded = isEmbedded;
        }

        public SpreadsheetPreviewViewModel Get_SpreadsheetPreview()
        {
           return SpreadsheetPreviewViewModel;
        }

        public event EventHandler RequestMoveCaret;
        /// <summary>
        /// Removing before adding means that however many times this is called with the same
        /// handler, it stays subscribed once; removing a handler that is not subscribed does
        /// nothing for a C# event.
        /// </summary>
        public void RequestMoveCaret_ReplaceHandler(EventHandler handler)
        {
          RequestMoveCaret -= handler;
          RequestMoveCaret += handler;
        }

        public void SetRootDockPanelEnabled(bool value)
        {
            RootDockPanelEnabled = value;
        }

        /// <summary>
        /// Only a Kanban child is told about a preview recalculation; focus view and a null child
        /// are skipped.
        /// </summary>
        public void OnPreviewRecalc()
        {
            if(!(ChildViewModel is FocusViewViewModel))
            {
                if(ChildViewModel is KanBanViewModel kb)
                    kb.OnPreviewRecalc();
            }
        }


        /// <summary>
        /// Always null.
        /// </summary>
        public System.Nullable<bool> UseDevTools
        {
            get
            {
                return null;
            }
        }

        public event System.EventHandler ViewModeChanged;

#region Control Bar Properties
        public ICommand NewProjectCommand { get; set; }
    public ICommand AIModelReviewCommand { get; set; }
    public ICommand OpenProjectCommand { get; set; }
        public ICommand SaveProjectCommand { get; set; }
        public ICommand BrowseForComponentCommand { get; set; }
        public ICommand MergeModelCommand { get; set; }
        public ICommand ExportComponentCommand { get; set; }
        public ICommand ImportModelCommand { get; set; }
        public ICommand SetMeaningCommand { get; set; }
        public ICommand ProtectBookCommand { get; private set; }
        public ICommand SetProjectPasswordCommand { get; set; }
        public ICommand ExitAppCommand { get; set; }
        public ICommand CopyCommand { get; private set; }
        public ICommand ClearCommand { get; private set; }
        public RelayCommand CutCommand { get; private set; }
        public ICommand PasteCommand { get; private set; }
        public ICommand ShowAllNodesCommand { get; private set; }
        public ICommand SelectAllNodesCommand { get; private set; }
        public ICommand ShowPlaceholdersCommand { get; private set; }
        public ICommand ShowUnitlessCommand { get; private set; }
        public ICommand ShowUnitIssuesCommand { get; private set; }
        public ICommand ShowCounterflowsCommand { get; private set; }
        public ICommand FindNextCommand { get; private set; }
        public ICommand AddExternalLinkCommand { get; private set; }
        public ICommand AddCommentCommand { get; private set; }
        public ICommand DeleteCommentCommand { get; private set; }
        public ICommand DeleteCommentsCommand { get; private set; }
        public ICommand SplitNodesCommand { get; private set; }
        public ICommand MergeNodesCommand { get; private set; }
        public ICommand PasteIntoReportCommand { get; private set; }
        public ICommand ChangeToBalanceCommand { get; private set; }
        public ICommand ChangeToFlowCommand { get; private set; }
        public ICommand ChangeToFlagCommand { get; private set; }
        public ICommand ChangeToReportLineCommand { get; private set; }
        public ICommand ChangeToReportHeaderCommand { get; private set; }
        public ICommand ChangeToReportSubHeaderCommand { get; private set; }
        public ICommand ShowSourceInExcelCommand { get; private set; }
        public ICommand TotalCommand { get; private set; }
        public ICommand CollapseAllCommand { get; private set; }
        public ICommand ExpandAllCommand { get; private set; }
        public ICommand UnpinChartsCommand { get; private set; }
        public ICommand SelectScenariosCommand { get; private set; }
        public ICommand DocumentInExcelCommand { get; private set; }
        public ICommand DocumentInPowerPointCommand { get; private set; }
        public ICommand DocumentInWordCommand { get; private set; }
        public ICommand SelectComparisonScenarioCommand { get; private set; }
        public RelayCommand ManageTableSheetCommand { get; private set; }
        public ICommand ShowChartCommand { get; private set; }
        public ICommand ExportScenariosCommand { get; private set; }
        public ICommand OpenTimeSettingsCommand {get;private set;}
        public ICommand AddActualsCommand { get; private set; }
        public ICommand AddActualsForOneEquationNodeCommand { get; private set; }
        public ICommand SetAxisCommand { get; set; }

        public ICommand ImportComponentCommand { get; private set; }
        public ICommand NewFlagCommand { get; set; }
        public ICommand NewIndexCommand { get; private set; }
        public ICommand NewDiscountFactorCommand { get; private set; }
        public ICommand SetFlagCommand { get; private set; }
        public ICommand SetIndexCommand { get; private set; }
        public ICommand SetDiscountCommand { get; private set; }
        public ICommand EditUnitsCommand { get; private set; }
        public ICommand DefaultUnitsCommand { get; private set; }
        public ICommand AutoUnitsCommand { get; private set; }
    public ICommand ManageUnitsCommand { get; private set; }
    public ICommand ArraysManageSelectionCommand { get; private set; }
    public ICommand BreakByArrayCommand {get;private set;}
    public ICommand AddTotalCommand { get; private set; }
        public ICommand NumberFormatEditCommand { get; private set; }
        public ICommand PreviewCommand { get; private set; }
        public ICommand ValidateCommand { get; private set; }
        public ICommand SendToExcelCommand { get; private set; }
        public ICommand TogglePreviewCommand { get; set; }
        public ICommand ToggleEquationNodeIconsCommand { get; private set; }
        public RelayCommand ShowValidationIssuesCommand { get; private set; }
        public ICommand ResetIgnoreListCommand { get; set; }
        public ICommand PlaceholdersToInputsCommand { get; private set; }

        public ICommand DataTableImportCommand { get; set; }
        public ICommand CompareProjectsCommand { get; set; }
        public ICommand ImportExcelIntoModelCommand { get; set; }

        public ICommand ImportDataCommand { get; set; }
        
        public ICommand OpenOptionsCommand { get; set; }
        public ICommand AddUDFCommand { get; set; }
        public ICommand CopyFormulasCommand { get; set; }
        public ICommand ExportIssuesCommand { get; set; }
        public ICommand PasteScopeCommand { get; set; }
        public ICommand CopyIssuesCommand { get; set; }
        public ICommand ResetDialogsCommand { get; set; }
    public ICommand ShowQuickStartPageCommand { get; private set; }
    public ICommand OpenCourseCommand {get;private set;}
        public ICommand EmailSupportCommand { get; private set; }
        public ICommand OpenDocumentationCommand { get; private set; }
        public ICommand OpenAboutDialogCommand { get; private set; }

        public ICommand AddItemCommand { get; set; }
        public ICommand AddBalanceCommand { get; set; }
        public ICommand AddGroupCommand { get; set; }
        public ICommand AddSubGroupCommand { get; set; }
        public ICommand AddOrEditSubscriptCommand { get; set; }
        public ICommand ManageSubscriptsCommand { get; set; }
        public ICommand ApplyStandardNumberFormatCommand { get; set; }
        public ICommand ApplyPercentUnitsCommand { get; set; }
        public ICommand ApplyFactorUnitsCommand { get; set; }
        public ICommand ApplyDateUnitsCommand { get; set; }
        public ICommand FlipConstantFlagCommand { get; set; }
        public ICommand GroupSelectedNodesInNewSectionCommand { get; set; }
        public ICommand MakeNewSectionCommand { get; set; }
        public ICommand MakeLambdaCommand { get; set; }
        public ICommand MakeLambdaLetCommand { get; set; }
        public ICommand UnfoldLambdasCommand { get; set; }
        public ICommand LaunchGPTCommand { get; set; }

        public RelayCommand OpenUndoHistoryMonitorCommand { get; set; }
        public RelayCommand DumpProjectCommand { get; set; }
        public RelayCommand ForceUpdateNodeColourCommand { get; set; }
        public RelayCommand SetDebugNodeColoursCommand { get; set; }
        public RelayCommand AssertNodeColoursCommand { get; private set; }
        public RelayCommand SelectAndDecryptCommand { get; private set; }

        public RelayCommand UndoCommand { get; set; }
        public RelayCommand RedoCommand { get; set; }
        public RelayCommand ToggleViewModeCommand { get; set; }
        
        public RelayCommand BeginEditNodeNameCommand { get; set; }
        public RelayCommand BeginEditEquationCommand { get; set; }
        public RelayCommand EndEditEquationCommand { get; set; }
        public RelayCommand AcceptEquationCommand { get; set; }

        private ICommand baseCopyCmd { get; set; }
        private ICommand basePasteCmd { get; set; }
        public RelayCommand CancelEquationCommand { get; set; }
        
        private ICommand AddActualsWithDate { get; set; }
        public ICommand RefreshFlagsCommand { get; set; }
        public ICommand RefreshIndicesCommand { get; set; }
        public ICommand RefreshDiscountsCommand { get; set; }
        public ICommand ShowAllProblemsCommand { get; private set; }
        public ICommand HideSelectedProblemsCommand { get; private set; }
        public ICommand CloseProblemsListCommand { get; private set; }
#endregion Control Bar Properties

        /// <summary>
        /// Chooses the command set once, from ViewerMode, so mainScreenProxy must already be
        /// assigned or the full set is built.
        /// </summary>
        private void InitializeCommands()
        {
            if (ViewerMode)
            {
                initialiseCommandsForViewerMode();
            }
            else
            {
                initialiseCommandsForFullMode();
            }
        }

        /// <summary>
        /// Viewer-mode commands: editing and file operations show a notice through
        /// commandNotAvailableViewMode, while read-only actions such as navigation, scenario
        /// selection, document export and preview come from the bridge service by name. Here
        /// MergeModelCommand is bound to the bridge's ImportModelCommand.
        /// </summary>
        private void initialiseCommandsForViewerMode()
        {
            IModelMakerBridgeService service = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();
            NewProjectCommand = new RelayCommand(commandNotAvailableViewMode, false);
            OpenProjectCommand = new RelayCommand(commandNotAvailableViewMode, false);
            SaveProjectCommand = new RelayCommand(commandNotAvailableViewMode, false);
            BrowseForComponentCommand = new RelayCommand(commandNotAvailableViewMode, false);
            MergeModelCommand = service.CreateCommand ("ImportModelCommand");
            ExportComponentCommand = new RelayCommand(commandNotAvailableViewMode, false);
            SetMeaningCommand = new RelayCommand(commandNotAvailableViewMode, false);
            ProtectBookCommand = new RelayCommand(commandNotAvailableViewMode, false);
            SetProjectPasswordCommand = new RelayCommand(commandNotAvailableViewMode, false);
            ExitAppCommand = service.CreateCommand ("ExitAppCommand");
            // copy/paste of nodes themselves disabled
            CopyCommand = new RelayCommand(commandNotAvailableViewMode, false);
            CutCommand = new RelayCommand(commandNotAvailableViewMode, false);
            PasteCommand = new RelayCommand(commandNotAvailableViewMode, false);

            MakeLambdaCommand = new RelayCommand(commandNotAvailableViewMode, false);
            MakeLambdaLetCommand = new RelayCommand(commandNotAvailableViewMode, false);
            UnfoldLambdasCommand = new RelayCommand(commandNotAvailableViewMode, false);
            ShowPlaceholdersCommand = new RelayCommand(commandNotAvailableViewMode, false);
            ShowUnitlessCommand = new RelayCommand(commandNotAvailableViewMode, false);
            ShowUnitIssuesCommand = new RelayCommand(commandNotAvailableViewMode, false);
            ShowAllNodesCommand = service.CreateCommand ("ShowAllNodesCommand");
            SelectAllNodesCommand = service.CreateCommand ("SelectAllNodesCommand", this);
            FindNextCommand = service.CreateCommand ("FindNextCommand");
            UnpinChartsCommand = service.CreateCommand ("UnpinChartsCommand");
            SelectScenariosCommand = service.CreateCommand ("SelectScenariosCommand");
            DocumentInExcelCommand = service.CreateCommand ("DocumentInExcelCommand");
            DocumentInPowerPointCommand = service.CreateCommand ("DocumentInPowerPointCommand");
            DocumentInWordCommand = service.CreateCommand ("DocumentInWordCommand");
            SelectComparisonScenarioCommand = service.CreateCommand ("SelectComparisonScenarioCommand");
            ManageTableSheetCommand = new RelayCommand(commandNotAvailableViewMode);
            ShowChartCommand = new RelayCommand(createChartCommand);
            ExportScenariosCommand = new RelayCommand(commandNotAvailableViewMode);

            AddExternalLinkCommand = new RelayCommand(commandNotAvailableViewMode);
            AddCommentCommand = new RelayCommand(commandNotAvailableViewMode);
            DeleteCommentCommand = new RelayCommand(commandNotAvailableViewMode);
            DeleteCommentsCommand = new RelayCommand(commandNotAvailableViewMode);
            SplitNodesCommand = new RelayCommand(commandNotAvailableViewMode);
            MergeNodesCommand = new RelayCommand(commandNotAvailableViewMode);
            PasteIntoReportCommand = new RelayCommand(commandNotAvailableViewMode);
            ChangeToBalanceCommand = new RelayCommand(commandNotAvailableViewMode);
            ChangeToFlowCommand = new RelayCommand(commandNotAvailableViewMode);
            ChangeToFlagCommand = new RelayCommand(commandNotAvailableViewMode);
            ChangeToReportLineCommand = new RelayCommand(commandNotAvailableViewMode);
            ChangeToReportHeaderCommand = new RelayCommand(commandNotAvailableViewMode);
            ChangeToReportSubHeaderCommand = new RelayCommand(commandNotAvailableViewMode);
            ShowSourceInExcelCommand = new RelayCommand(commandNotAvailableViewMode);
            TotalCommand = new RelayCommand(commandNotAvailableViewMode);
            CollapseAllCommand = service.CreateCommand ("CollapseAllCommand", this);
            ExpandAllCommand = service.CreateCommand ("ExpandAllCommand", this);
            OpenTimeSettingsCommand = new RelayCommand(commandNotAvailableViewMode);
            AddActualsCommand = new RelayCommand(commandNotAvailableViewMode);

            AddActualsWithDate = new RelayCommand(commandNotAvailableViewMode);
            AddActualsForOneEquationNodeCommand = new RelayCommand(commandNotAvailableViewMode);
            SetAxisCommand = new RelayCommand(commandNotAvailableViewMode);
            ImportComponentCommand = new RelayCommand(commandNotAvailableViewMode);
            NewFlagCommand = new RelayCommand(commandNotAvailableViewMode);
            NewIndexCommand = new RelayCommand(commandNotAvailableViewMode);
            NewDiscountFactorCommand = new RelayCommand(commandNotAvailableViewMode);
            SetFlagCommand = new RelayCommand(commandNotAvailableViewMode);
            SetIndexCommand = new RelayCommand(commandNotAvailableViewMode);
            SetDiscountCommand = new RelayCommand(commandNotAvailableViewMode);
            EditUnitsCommand = new RelayCommand(commandNotAvailableViewMode);
            DefaultUnitsCommand = new RelayCommand(commandNotAvailableViewMode);

            AutoUnitsCommand = new RelayCommand(commandNotAvailableViewMode);
            ManageUnitsCommand = new RelayCommand(commandNotAvailableViewMode);
            ArraysManageSelectionCommand = new RelayCommand(commandNotAvailableViewMode);
            BreakByArrayCommand = new RelayCommand(commandNotAvailableViewMode);
            AddTotalCommand = new RelayCommand(commandNotAvailableViewMode);
            NumberFormatEditCommand = new RelayCommand(commandNotAvailableViewMode);
            PreviewCommand = service.CreateCommand ("PreviewCommand");
            ValidateCommand = new RelayCommand(commandNotAvailableViewMode);
            SendToExcelCommand = new RelayCommand(commandNotAvailableViewMode);
            TogglePreviewCommand = service.CreateCommand("TogglePreviewCommand");
            ShowValidationIssuesCommand = new RelayCommand(commandNotAvailableViewMode);
            ResetIgnoreListCommand = new RelayCommand(commandNotAvailableViewMode);
            PlaceholdersToInputsCommand = new RelayCommand(commandNotAvailableViewMode);
            OpenOptionsCommand = new RelayCommand(commandNotAvailableViewMode);
            ResetDialogsCommand = new RelayCommand(commandNotAvailableViewMode);
            EmailSupportCommand = service.CreateCommand ("EmailSupportCommand");
            ShowFunctionOnlineHelpCommand = new RelayCommand(showFunctionOnlineHelp);
            OpenDocumentationCommand = service.CreateCommand ("OpenDocumentationCommand");
            OpenAboutDialogCommand = service.CreateCommand ("OpenAboutDialogCommand");
            ShowQuickStartPageCommand = service.CreateCommand ("ShowQuickStartPageCommand");
            OpenCourseCommand = service.CreateCommand("OpenCourseCommand");
            AddItemCommand = new RelayCommand(commandNotAvailableViewMode);
            AddBalanceCommand = new RelayCommand(commandNotAvailableViewMode);
            AddGroupCommand = new RelayCommand(commandNotAvailableViewMode);
            AddSubGroupCommand = new RelayCommand(commandNotAvailableViewMode);
            AddOrEditSubscriptCommand = new RelayCommand(commandNotAvailableViewMode);
            ManageSubscriptsCommand = new RelayCommand(commandNotAvailableViewMode);
            ApplyStandardNumberFormatCommand = new RelayCommand(commandNotAvailableViewMode);
            ApplyPercentUnitsCommand = new RelayCommand(commandNotAvailableViewMode);
            ApplyFactorUnitsCommand = new RelayCommand(commandNotAvailableViewMode);
            ApplyDateUnitsCommand = new RelayCommand(commandNotAvailableViewMode);
            FlipConstantFlagCommand = new RelayCommand(commandNotAvailableViewMode);
            GroupSelectedNodesInNewSectionCommand = new RelayCommand(commandNotAvailableViewMode);
            MakeNewSectionCommand = new RelayCommand(commandNotAvailableViewMode);
            LaunchGPTCommand = new RelayCommand(commandNotAvailableViewMode);
            OpenUndoHistoryMonitorCommand = new RelayCommand(OpenUndoHistoryMonitor);
            DumpProjectCommand = new RelayCommand(DumpProject);
            DataTableImportCommand = service.CreateCommand("DataTableImportCommand");
            CompareProjectsCommand = service.CreateCommand("CompareProjectsCommand");
            ImportExcelIntoModelCommand = service.CreateCommand("ImportExcelIntoModelCommand");         
            ForceUpdateNodeColourCommand = new RelayCommand(ForceUpdateNodeColour, false);
            SetDebugNodeColoursCommand = new RelayCommand(SetDebugNodeColours, false);
            AssertNodeColoursCommand = new RelayCommand(AssertNodeColours, false);
            SelectAndDecryptCommand = new RelayCommand(SelectOBZFileAndSaveAsDecrypted, false);
            ImportDataCommand = service.CreateCommand("ImportDataCommand");
            // Undo, redo and view toggling keep real handlers even in viewer mode; their
            // CanExecute delegates decide when they are available.
            UndoCommand = new RelayCommand(Undo, CanExecuteUndo, false); ;
            RedoCommand = new RelayCommand(Redo, CanExecuteRedo, false); ;
            ToggleViewModeCommand = new RelayCommand(ToggleViewMode, CanExecuteToggleViewMode, false);
            BeginEditNodeNameCommand = new RelayCommand(commandNotAvailableViewMode);
            BeginEditEquationCommand = new RelayCommand(commandNotAvailableViewMode);
            EndEditEquationCommand = new RelayCommand(commandNotAvailableViewMode);
            AcceptEquationCommand = new RelayCommand(commandNotAvailableViewMode);
            CancelEquationCommand = new RelayCommand(commandNotAvailableViewMode);
            RefreshFlagsCommand = new RelayCommand(commandNotAvailableViewMode);
            RefreshIndicesCommand = new RelayCommand(commandNotAvailableViewMode);
            RefreshDiscountsCommand = new RelayCommand(commandNotAvailableViewMode);
            // The problems list commands are live in viewer mode too.
            ShowAllProblemsCommand = new RelayCommand(ShowAllProblems);
            HideSelectedProblemsCommand = new RelayCommand(HideSelectedProblems, CanExecuteHideSelectedProblems );
            CloseProblemsListCommand = new RelayCommand(CloseProblemsList);
        }

        /// <summary>
        /// Shared handler for every command the viewer build does not offer; it only shows a
        /// message box.
        /// </summary>
        private void commandNotAvailableViewMode()
        {
            MessageBox.Show("That is only available in the full version of Openbox, not in the free viewer.", "Openbox");
        }
        
        /// <summary>
        /// Full-mode commands: most are fetched by name from the bridge service, and the rest are
        /// RelayCommands bound to the private handlers further down. SetIndexCommand and
        /// SetDiscountCommand reuse the single SetFlagIndexDiscountCommand instance, and
        /// ManageSubscriptsCommand is a second command built from the ArraysManageSelectionCommand
        /// name.
        /// </summary>
        private void initialiseCommandsForFullMode()
        {
            IModelMakerBridgeService service = ApplicationServiceProvider.Instance.GetService<IModelMakerBridgeService>();
            AIModelReviewCommand = new RelayCommand(AIModelReview, false);
            NewProjectCommand = service.CreateCommand ("NewProjectCommand");
            OpenProjectCommand = service.CreateCommand ("OpenProjectCommand");
            SaveProjectCommand = service.CreateCommand ("SaveProjectCommand");
            BrowseForComponentCommand = service.CreateCommand ("BrowseForComponentCommand");
            ImportModelCommand = service.CreateCommand ("ImportModelCommand");
            ExportComponentCommand = service.CreateCommand ("ExportComponentCommand", this);
            SetMeaningCommand = service.CreateCommand ("SetMeaningCommand");
            ProtectBookCommand = service.CreateCommand ("ProtectBookCommand");
            SetProjectPasswordCommand = service.CreateCommand ("SetProjectPasswordCommand");
            ExitAppCommand = service.CreateCommand ("ExitAppCommand");

            ShowFunctionOnlineHelpCommand = new RelayCommand(showFunctionOnlineHelp);
            LaunchGPTCommand = new RelayCommand(launchAmy);

            // The bridge copy and paste commands are kept privately and wrapped by CopyCommand and
            // PasteCommand, so each copy and paste goes through the cut cache logic in the region
            // below.
            baseCopyCmd = service.CreateCommand ("CopyCommand", this);
            basePasteCmd = service.CreateCommand ("PasteCommand");

            CopyCommand = new RelayCommand(CopySelectionCmd, baseCopyCmd.CanExecute(null));
            CutCommand = new RelayCommand(CutSelectionCmd, baseCopyCmd.CanExecute(null));
            ClearCommand = new RelayCommand(ClearCutOrCopy, false);
            PasteCommand = new RelayCommand(PasteSelectionCmd, false);

            ToggleEquationNodeIconsCommand = new RelayCommand(cmdToggleEquationNodeIcons, false);

            DocumentInExcelCommand = service.CreateCommand ("DocumentInExcelCommand");
            DocumentInPowerPointCommand = service.CreateCommand ("DocumentInPowerPointCommand");
            DocumentInWordCommand = service.CreateCommand ("DocumentInWordCommand");
            MakeLambdaCommand = service.CreateCommand ("MakeLambdas");
            MakeLambdaLetCommand = service.CreateCommand ("MakeLambdaLetCommand");
            UnfoldLambdasCommand = new RelayCommand(UnfoldLambdas,false);
            ManageTableSheetCommand = new RelayCommand(manageTableSheetCommand);

            ShowPlaceholdersCommand = new RelayCommand(showOnlyPlaceholdersCommand,false);
            ShowUnitlessCommand = new RelayCommand(showOnlyUnitlessCommand, false);
            ShowUnitIssuesCommand = new RelayCommand(showOnlyUnitIssuesCommand, false);
            ShowCounterflowsCommand = new RelayCommand(showOnlyCounterflowsCommand, false);
            ShowAllNodesCommand = service.CreateCommand ("ShowAllNodesCommand");
            SelectAllNodesCommand = service.CreateCommand ("SelectAllNodesCommand", this);
            FindNextCommand = service.CreateCommand ("FindNextCommand");
            UnpinChartsCommand = service.CreateCommand ("UnpinChartsCommand");
            SelectScenariosCommand = service.CreateCommand ("SelectScenariosCommand");
            SelectComparisonScenarioCommand = service.CreateCommand ("SelectComparisonScenarioCommand");
            ShowChartCommand = new RelayCommand(createChartCommand,false);
            ExportScenariosCommand = new RelayCommand(exportScenariosCommand, false);

            AddExternalLinkCommand = service.CreateCommand ("AddExternalLinkCommand");
            AddCommentCommand = service.CreateCommand ("AddCommentCommand");
            DeleteCommentCommand = new RelayCommand(privDeleteCommentsFromSelected, false);
            DeleteCommentsCommand = new RelayCommand(privDeleteAllComments, false);
            SplitNodesCommand = service.CreateCommand ("SplitNodesCommand");
            MergeNodesCommand = service.CreateCommand ("MergeNodesCommand", this);
            PasteIntoReportCommand = service.CreateCommand ("CmdReportPaster");
            ChangeToBalanceCommand = service.CreateCommand ("ChangeToBalanceCommand");
            ChangeToFlowCommand = service.CreateCommand ("ChangeToFlowCommand");
            ChangeToFlagCommand = service.CreateCommand ("ChangeToFlagCommand");
            ChangeToReportLineCommand = service.CreateCommand ("ChangeToReportLineCommand", this);
            ChangeToReportHeaderCommand = service.CreateCommand ("ChangeToReportHeaderCommand", this);
            ChangeToReportSubHeaderCommand = service.CreateCommand ("ChangeToReportSubHeaderCommand", this);
            ShowSourceInExcelCommand = new RelayCommand(showSourceInExcelCommand);
            TotalCommand = service.CreateCommand ("TotalCommand");
            CollapseAllCommand = service.CreateCommand ("CollapseAllCommand", this);
            ExpandAllCommand = service.CreateCommand ("ExpandAllCommand", this);
            OpenTimeSettingsCommand = service.CreateCommand("OpenTimeSettingsCommand");
            // The visible actuals command only asks for a date; AddActualsWithDate, the bridge
            // command, then receives that date as its parameter.
            AddActualsCommand = new RelayCommand(AskActualsDateAndAdd);
            AddActualsWithDate = service.CreateCommand("AddActualsCommand");
            service.CreateCommand("AddActualsCommand");

            AddActualsForOneEquationNodeCommand = service.CreateCommand("AddActualsOneEquationNode");
            SetAxisCommand = service.CreateCommand("SetAxisCommand");
            ImportComponentCommand = service.CreateCommand ("ImportComponentCommand", this);
            NewFlagCommand = service.CreateCommand ("NewFlagCommand", this);
            NewIndexCommand = service.CreateCommand ("NewIndexCommand", this);
            NewDiscountFactorCommand = service.CreateCommand ("NewDiscountFactorCommand", this);
            SetFlagCommand = service.CreateCommand ("SetFlagIndexDiscountCommand");
            SetIndexCommand = SetFlagCommand;
            SetDiscountCommand = SetFlagCommand;
            EditUnitsCommand = new RelayCommand(EditUnits);
            DefaultUnitsCommand = service.CreateCommand ("DefaultUnitsCommand");
            
            AutoUnitsCommand = service.CreateCommand("AutoUnitsCommand");
            ManageUnitsCommand = service.CreateCommand("ManageUnitsCommand");
            ArraysManageSelectionCommand = service.CreateCommand("ArraysManageSelectionCommand");
            BreakByArrayCommand = service.CreateCommand("BreakByArrayCommand");

            // AddTotalCommand and TotalCommand are separate instances created from the same bridge
            // name.
            AddTotalCommand = service.CreateCommand ("TotalCommand");
            NumberFormatEditCommand = new RelayCommand(OnNumberFormatEditClick);
            PreviewCommand = service.CreateCommand ("PreviewCommand");
            ValidateCommand = service.CreateCommand ("ValidateCommand");
            SendToExcelCommand = service.CreateCommand ("SendToExcelCommand");
            TogglePreviewCommand = service.CreateCommand("TogglePreviewCommand");
            ShowValidationIssuesCommand = new RelayCommand(toggleValidationIssuesCommand, false);
            ResetIgnoreListCommand = service.CreateCommand ("ResetIgnoreListCommand");
            PlaceholdersToInputsCommand = service.CreateCommand ("PlaceholdersToInputsCommand");
            OpenOptionsCommand = service.CreateCommand ("OpenOptionsCommand");
            AddUDFCommand = new RelayCommand(addUDFToSelection);
            CopyFormulasCommand = new CopyFormulasCommand(project);
            ExportIssuesCommand = new RelayCommand(exportIssuesToTXTAndCSV);
            PasteScopeCommand = new PasteScopeCommand();
            CopyIssuesCommand = new RelayCommand(copyIssuesToClipboard);
            ResetDialogsCommand = service.CreateCommand ("ResetDialogsCommand");
            EmailSupportCommand = service.CreateCommand ("EmailSupportCommand");
            OpenDocumentationCommand = service.CreateCommand ("OpenDocumentationCommand");
            OpenAboutDialogCommand = service.CreateCommand ("OpenAboutDialogCommand");
            ShowQuickStartPageCommand = service.CreateCommand ("ShowQuickStartPageCommand");
            OpenCourseCommand = service.CreateCommand("OpenCourseCommand");
            AddItemCommand = service.CreateCommand ("AddItemCommand", this);
            AddBalanceCommand = service.CreateCommand ("AddBalanceCommand", this);
            AddGroupCommand = service.CreateCommand ("AddGroupCommand", this);
            AddSubGroupCommand = service.CreateCommand ("AddSubGroupCommand", this);
            AddOrEditSubscriptCommand = service.CreateCommand ("AddOrEditSubscriptCommand");
            ManageSubscriptsCommand = service.CreateCommand ("ArraysManageSelectionCommand");
            ApplyStandardNumberFormatCommand = service.CreateCommand ("ApplyStandardNumberFormatCommand");
            ApplyPercentUnitsCommand = service.CreateCommand ("ApplyPercentUnitsCommand");
            ApplyFactorUnitsCommand = service.CreateCommand ("ApplyFactorUnitsCommand");
            ApplyDateUnitsCommand = service.CreateCommand ("ApplyDateUnitsCommand");
            FlipConstantFlagCommand = service.CreateCommand ("FlipConstantFlagCommand");
            GroupSelectedNodesInNewSectionCommand = service.CreateCommand ("GroupSelectedNodesInNewSectionCommand", this);
            MakeNewSectionCommand = new RelayCommand(newSection);
            OpenUndoHistoryMonitorCommand = new RelayCommand(OpenUndoHistoryMonitor);
            DumpProjectCommand = new RelayCommand(DumpProject);
            DataTableImportCommand = service.CreateCommand("DataTableImportCommand");
            CompareProjectsCommand = service.CreateCommand("CompareProjectsCommand");
            ImportExcelIntoModelCommand = service.CreateCommand("ImportExcelIntoModelCommand");
            ForceUpdateNodeColourCommand = new RelayCommand(ForceUpdateNodeColour, false);
            SetDebugNodeColoursCommand = new RelayCommand(SetDebugNodeColours, false);
            AssertNodeColoursCommand = new RelayCommand(AssertNodeColours, false);
            SelectAndDecryptCommand = new RelayCommand(SelectOBZFileAndSaveAsDecrypted, false);
            ImportDataCommand = service.CreateCommand("ImportDataCommand");
            
            UndoCommand = new RelayCommand(Undo, CanExecuteUndo, false); ;
            RedoCommand = new RelayCommand(Redo, CanExecuteRedo, false); ;
            ToggleViewModeCommand = new RelayCommand(ToggleViewMode, CanExecuteToggleViewMode, false);
            BeginEditNodeNameCommand = new RelayCommand(BeginEditNodeName);
            // Beginning an edit from a key press is gated by CanBeginEditEquation and moves the
            // caret to the end of the formula.
            BeginEditEquationCommand = new RelayCommand(BeginEditEquationFromKeyPress, CanBeginEditEquation, false);
            EndEditEquationCommand = new RelayCommand(EndEditEquation);
            AcceptEquationCommand = new RelayCommand(AcceptEquation);
            CancelEquationCommand = new RelayCommand(CancelEquation);
            RefreshFlagsCommand = new RelayCommand(RefreshFlags, false);
            RefreshIndicesCommand = new RelayCommand(RefreshIndices, false);
            RefreshDiscountsCommand = new RelayCommand(RefreshDiscounts, false);
            ShowAllProblemsCommand = new RelayCommand(ShowAllProblems);
            HideSelectedProblemsCommand = new RelayCommand(HideSelectedProblems, CanExecuteHideSelectedProblems);
            CloseProblemsListCommand = new RelayCommand(CloseProblemsList);

        }

        /// <summary>
        /// Runs CopyFormulasCommand first and, after a .txt name is chosen, writes whatever text
        /// the clipboard then holds to that file. The problem list is then saved beside it with the
        /// extension changed to .csv, so model.txt gives model.csv. Cancelling the dialog writes
        /// neither file, though CopyFormulasCommand has already run.
        /// </summary>
        private void exportIssuesToTXTAndCSV()
        {
            CopyFormulasCommand copyCommand = new CopyFormulasCommand(project);
            copyCommand.Execute(null);
            
            using (SaveFileDialog sfd = new SaveFileDialog())
            {
                sfd.Filter = "Text files|*.txt";
                sfd.OverwritePrompt = true;
                sfd.Title = "Save model as text file";
                if (sfd.ShowDialog() == DialogResult.OK)
                {
                    string toCopy = System.Windows.Forms.Clipboard.GetText();
                    string saveName = sfd.FileName;
                    {
                        File.WriteAllText(saveName, toCopy);
                    }

                    SaveListAsCsv(saveName, _validationProblemsFound); 
                }
            }

        }

        /// <summary>
        /// Joins the displayed problems one per line using each item's string form; before any
        /// validation has filled the list it is null and nothing is copied.
        /// </summary>
        private void copyIssuesToClipboard()
        {
          if (_validationProblemsFound == null)
          {
            return;
          }

          System.Windows.Forms.Clipboard.SetText(string.Join(Environment.NewLine, _validationProblemsFound));
        }

        private void AIModelReview()
        {

        }

        /// <summary>
        /// Opens Amy behind the AI licence flags: the transcript builder (AITranscript) where AI build
        /// is licensed, else the chat about the open model (AITest) where AI review is. Amy.dll
        /// references this assembly, so it is found by name when the command runs, beside ModelMaker.dll.
        /// </summary>
        private void launchAmy()
        {
            // With neither AI licence the viewer-mode notice is shown instead.
            if (!AIBuildLicensed && !AIReviewLicensed)
            {
                commandNotAvailableViewMode();
                return;
            }
            // The assembly is found by its assembly-qualified type name; a null type means it
            // could not be loaded, and a message is shown instead of a failure.
            Type factory = Type.GetType("Amy.AIWrapperFactory, Amy");
            if (factory == null)
            {
                MessageBox.Show("Amy needs Amy.dll beside ModelMaker.dll.", "Openbox");
                return;
            }
            LLMToUse llm = ModelMakerOptions.LLMUsedForAmy;
            // The static SetAPIKey gets the chosen LLM and its key: ModelMakerOptions.ClaudeKey
            // for LLMToUse.Claude and ModelMakerOptions.OpenAIKey otherwise.
            factory.GetMethod("SetAPIKey").Invoke(null, new object[] { llm, llm == LLMToUse.Claude ? ModelMakerOptions.ClaudeKey : ModelMakerOptions.OpenAIKey });
            // Passed as a delegate, not a value, so the AI window reads whatever project is
            // current at each call rather than the one open at launch.
            Func<IProject> currentProject = () => Project;
            Func<string, bool> isValidOBXFormula = NativeParser.IsValidOBXFormula;
            Func<string, IProject> loadComponent = Project.LoadComponentInternal;
            // the component library's examples for Amy (FewShotComponents), embedded in the background
            Type.GetType("ComponentSuggester.ComponentEmbeddingManager, ComponentSuggester").GetMethod("Initialize").Invoke(null, new object[] { ModelMakerOptions.OpenAIKey, new DirectoryInfo(ModelMakerOptions.LibraryLocation), ".obc", loadComponent });
            // The constructor arguments depend on the licence: the build window takes five, while
            // the review window takes an extra AmyType value parsed from the name EditModel,
            // placed before the component loader. The window is shown non-modally.
            object[] args = AIBuildLicensed
                ? new object[] { Dispatcher.CurrentDispatcher, currentProject, MainScreen.Instance, isValidOBXFormula, loadComponent }
                : new object[] { Dispatcher.CurrentDispatcher, currentProject, MainScreen.Instance, isValidOBXFormula, Enum.Parse(Type.GetType("Amy.AmyType, Amy"), "EditModel"), loadComponent };
            ((System.Windows.Forms.Form)Activator.CreateInstance(Type.GetType(AIBuildLicensed ? "Amy.AITranscript, Amy" : "Amy.AITest, Amy"), args)).Show();
        }


        /// <summary>
        /// Acts on the first selected equation node only. A node with no ExcelSource was not read
        /// from a workbook and gets a message; Show returns false when the workbook cannot be
        /// opened, and the message then names its full path.
        /// </summary>
        private void showSourceInExcelCommand()
        {
            if (!project.SelectedEquationNodes.Any())
            {
                MessageBox.Show(@"There is nothing selected", @"Openbox");
                return;
            }

            IEquationNode firstSelEqn = project.SelectedEquationNodes.First();
           
            if(firstSelEqn.ExcelSource == null)
            {
                MessageBox.Show(@"That calculation was not read in from Excel.", @"Openbox");
                return;
            }

            if( !firstSelEqn.ExcelSource.Show(ModelMakerOptions.OpenExcelFilesWhenReviewingIngested))
            {
                MessageBox.Show("Could not open the source Excel file: " 
                    + firstSelEqn.ExcelSource.WorkbookFullPath + "\n\n"
                    + " Please check that it is available and try again.");
            }

        }

        /// <summary>
        /// Creates a section named "New section" next to the first selected item, or inside the
        /// unallocated group when nothing is selected. A selected group receives it as a child;
        /// otherwise it is inserted at the item's position in its parent, just before that item, or
        /// appended when the item is last or not found. With five children and index 2 selected it
        /// goes in at index 2; with index 4 selected it is appended.
        /// </summary>
        private void newSection()
        {
            INode selectedItem;
            if(project.Selection == null || !project.Selection.Any())
            {
                selectedItem = project.UnallocatedGroup;
            }
            else
            {
                selectedItem = project.Selection.First();
            }
            
            IGroupNode  newSection = project.NodeFactory.GroupNode(project);
            newSection.Name = "New section";

            if (selectedItem is IGroupNode)
            {
                    newSection.MoveToGroup(selectedItem as IGroupNode);
            }
            else
            {
                IGroupNode currentGroup = selectedItem.Group;
                // An item with no parent falls back to the unallocated group; if the item is not
                // among its children IndexOf gives -1 and the section is appended.
                if (currentGroup == null)
                {
                    currentGroup = project.UnallocatedGroup;
                }

                int pos = currentGroup.Children.IndexOf(selectedItem);
                if (pos < 0 || pos >= currentGroup.Children.Count - 1)
                {
                    currentGroup.Children.Add(newSection);
                }
                else
                {
                    currentGroup.Children.Insert(pos, newSection);
                }
            }
        }

        /// <summary>
        /// Filters every equation node by the condition: matches become visible and have all their
        /// folded ancestor groups opened, the rest are hidden. Visible is written only when its
        /// value differs.
        /// </summary>
        private void showOnlyNodesWithCondition(Func<IEquationNode, bool> condition)
        {
            foreach (IEquationNode eqnNode in project.EquationNodes())
            {
                if (condition(eqnNode))
                {
                    if (!eqnNode.Visible)
                        eqnNode.Visible = true;

                    expandGroupsIfNecessary(eqnNode);
                }
                else
                {
                    if (eqnNode.Visible)
                        eqnNode.Visible = false;
                }
            }

        }

        /// <summary>
        /// Recursive walk up the group chain that stops at a node with no group, unfolding each
        /// folded ancestor on the way.
        /// </summary>
        private void expandGroupsIfNecessary(INode node)
        {
            if (node.Group == null)
                return;

            if (node.Group.Folded)
            {
                node.Group.Folded = false;
            }

            expandGroupsIfNecessary(node.Group);
        }

        private static bool isPlaceholder(IEquationNode x)
        {
            return x.IsPlaceholder;
        }

        private static bool hasNoUnits(IEquationNode x)
        {
            return !x.HasUnits;
        }

        private void showOnlyUnitlessCommand()
        {
            showOnlyNodesWithCondition(hasNoUnits);
        }

        private void showOnlyPlaceholdersCommand()
        {
            showOnlyNodesWithCondition(isPlaceholder);
        }

        private void showOnlyUnitIssuesCommand()
        {
            showOnlyNodesWithCondition(hasUnitError);
        }

        private void showOnlyCounterflowsCommand()
        {
            showOnlyNodesWithCondition(isCounterflow);
        }

        private bool hasUnitError(IEquationNode arg)
        {
            return !arg.UnitsValid;
        }

        /// <summary>
        /// A node counts as a counterflow when either its horizontal or its vertical counterflow
        /// list exists and is non-empty.
        /// </summary>
        private bool isCounterflow(IEquationNode arg)
        {
            if (arg.HorizontalCounterflows != null && arg.HorizontalCounterflows.Any())
                return true;

            if (arg.VerticalCounterflows != null && arg.VerticalCounterflows.Any())
                return true;

            return false;
        }

        /// <summary>
        /// These are the commands to create a new table, e.g scenarios, cash flows,  etc
        /// </summary>
        private void manageTableSheetCommand()
        {
            // Only acts while the Kanban view is the current child; in diagram or focus views the
            // command does nothing.
            KanBanViewModel cachedKanBan = ChildViewModel as KanBanViewModel;
            cachedKanBan?.ManageTableSheetCommand();
        }

        /// <summary>
        /// Exports scenario results as a workbook, and after each failed save asks for a new name
        /// until a save succeeds or the dialog is cancelled, which ends the loop with nothing
        /// saved. Cancelling the first prompt returns before the workbook is built.
        /// </summary>
        private void exportScenariosCommand()
        {
            string exportFileName = getExportFileName();
            if (string.IsNullOrEmpty(exportFileName))
                return;

            IWorkbook wb = Project.ScenariosWithResults.ExportToPowerBITable();

            bool saveSucceeded = false;
            do
            {
                try
                {
                    wb.SaveAs(exportFileName, FileFormat.OpenXMLWorkbook);
                    saveSucceeded = true;
                }
                catch (Exception)
                {
                    MessageBox.Show(@"There was a problem saving under that name. Please choose another.");
                    exportFileName = getExportFileName();
                    if (string.IsNullOrEmpty(exportFileName))
                        break;
                }
            } while (!saveSucceeded);
        }

        /// <summary>
        /// Returns the chosen path, or an empty string on cancel, which both callers in
        /// exportScenariosCommand treat as stop.
        /// </summary>
        private string getExportFileName()
        {
            SaveFileDialog ofd = new SaveFileDialog()
            {
                OverwritePrompt = true,
                Filter = "Excel files (*.xlsx)|*.xlsx|All files (*.*)|*.*", Title = @"Choose what name to save the scenario results under"

            };

            if (ofd.ShowDialog() == DialogResult.OK)
            {
                return ofd.FileName;
            }

            return "";
        }


        /// <summary>
        /// Delegates to ProjectReportHandler, passing unfoldGroups through unchanged.
        /// </summary>
        public void BringIntoViewOnKanBan(INode selectedNode, bool unfoldGroups)
        {
            ProjectReportHandler.Instance.BringIntoView(selectedNode, unfoldGroups);
        }

        /// <summary>
        /// _allowMoveAwayFromFormulaBar is true only while the browser is launched and is reset in
        /// finally even if Process.Start throws; editing is then set back on.
        /// </summary>
        private void showFunctionOnlineHelp()
        {
            try
            {
                this._allowMoveAwayFromFormulaBar = true;

                  Process.Start(FormulaHelpURL);
                IsEditingEquation = true;

            }
            finally
            {
                this._allowMoveAwayFromFormulaBar = false;
            }
        }

        /// <summary>
        /// Needs the current child to implement IViewModelFinder; each selected equation node whose
        /// view model is found there runs its own chart command, and nodes without one are skipped.
        /// </summary>
        private void createChartCommand()
        {
            if (this.project == null)
                return;
            if (this.ChildViewModel is IViewModelFinder viewModelFinder)
            {
                foreach (IEquationNode selectedEquationNode in this.project.SelectedEquationNodes)
                {
                    if (viewModelFinder.TryFindViewModel(selectedEquationNode) is EquationNodeViewModel nodeViewModel)
                        nodeViewModel.ShowChartCommand.Execute(null);
                }
            }
        }

        private void privDeleteCommentsFromSelected()
        {
            deleteAllComments(Project.SelectedEquationNodes);
        }

        /// <summary>
        /// Asks for confirmation first; any answer but Yes leaves every comment untouched.
        /// </summary>
        private void privDeleteAllComments()
        {
            if (System.Windows.MessageBox.Show(@"Are you sure you want to delete all the comments in the model?", @"Openbox", MessageBoxButton.YesNo) !=
                MessageBoxResult.Yes)
            {
                return;
            }

            deleteAllComments(Project.EquationNodes());
        }

        /// <summary>
        /// Comments are cleared to empty strings, not null.
        /// </summary>
        private static void deleteAllComments( IEnumerable<IEquationNode> nodes )
        {
            foreach (IEquationNode node in nodes)
            {
                node.Comment = "";
            }
        }

        /// <summary>
        /// The command is built fresh on each call and runs on the current selection only when
        /// CanExecute(null) allows it.
        /// </summary>
        private void addUDFToSelection()
        {
            AddUDFCommand command = new AddUDFCommand();
            if (command.CanExecute(null))
            {
                command.Execute(project.SelectedEquationNodes);
            }
        }

        /// <summary>
        /// Setting persists the choice into ModelMakerOptions and pushes it to the child view
        /// models; the field initialiser reads the stored option, so a new instance starts from it.
        /// </summary>
        public bool EquationNodesVisible
        {
            get => _equationNodesVisible;

            set
            {
                Set(ref _equationNodesVisible, value);
                ModelMakerOptions.ShowEquationNodeIcons = value;
                notifyChangeInEquationNodesVisible();
            }
        }
        private bool _equationNodesVisible = ModelMakerOptions.ShowEquationNodeIcons;

        private void cmdToggleEquationNodeIcons()
        {
            this.EquationNodesVisible = !this.EquationNodesVisible;
            this.notifyChangeInEquationNodesVisible();
        }

        /// <summary>
        /// Only Kanban and Focus modes forward the change; in any other mode the children are not
        /// told. Each target is null-checked because the child view models are created lazily.
        /// </summary>
        private void notifyChangeInEquationNodesVisible()
        {
            switch (this.CurrentViewMode)
            {
                case ViewMode.Kanban:
                case ViewMode.Focus:
                    DynamicFocusViewViewModel?.OnToggleEquationNodeIcons(this.EquationNodesVisible);
                    cachedKanBanViewModel?.OnToggleEquationNodeIcons(this.EquationNodesVisible);
                    this.DiagramViewModel?.OnToggleEquationNodeIcons(this.EquationNodesVisible);
                    break;
            }
        }

        public UnitsDropdownVM UnitsViewModel{ get; set; }

        /// <summary>
        /// Creates a new units view model for the current selection on each call, replacing
        /// UnitsViewModel, and shows the dropdown non-modally.
        /// </summary>
        private void EditUnits()
        {
            UnitsViewModel = new UnitsDropdownVM(Project, Project.SelectedEquationNodes);
            UnitsViewModel.Refresh();
            new UnitsDropDown()
            {
                DataContext = UnitsViewModel
            }.Show();
    }

        /// <summary>
        /// Reads false when the project has no actuals helper. Turning it on without a helper runs
        /// AddActualsCommand, which first asks for a date, instead of setting a flag; if that
        /// prompt is cancelled no helper exists and the getter still reads false. The change is
        /// always raised so the binding re-reads the real state.
        /// </summary>
        public bool AutoAddActuals
        {
            get
            {
                return project.ActualsHelper != null ? Project.ActualsHelper.AutoAddActuals : false;
            }
            set
            {
                if(value)
                {
                    if (project.ActualsHelper == null)
                        AddActualsCommand.Execute(null);
                    else
                        project.ActualsHelper.AutoAddActuals = true;
                }
                else
                {
                    if (project.ActualsHelper != null)
                        project.ActualsHelper.AutoAddActuals = false;
                }
                RaisePropertyChanged("AutoAddActuals");

            }
        }

        private bool _showReport = true;
        /// <summary>
        /// Width in pixels the problems pane opens to; a width of 1 is used throughout as
        /// collapsed.
        /// </summary>
        const int defaultValidationWindowWidth = 530;

        /// <summary>
        /// Any width above 1 counts as open, so the toggle collapses it to 1; a width of 1 or less
        /// opens it to the default 530.
        /// </summary>
        private void toggleValidationIssuesCommand()
        {
          if(_validationWindowWidth >1)
          {
                ValidationWindowWidth = "1";
          }
          else
          {
            ValidationWindowWidth = defaultValidationWindowWidth.ToString();
          }
        }

        public ReportHeaderFormatViewModel ReportHeadingFormats { get; private set; }

        /// <summary>
        /// Takes a file name from a text prompt; an empty or cancelled entry returns, otherwise
        /// Project.GetFileDebug handles the file and the name it returns is shown.
        /// </summary>
        private void SelectOBZFileAndSaveAsDecrypted()
        {
            string input = Microsoft.VisualBasic.Interaction.InputBox("Paste in the name of the file to open", "Openbox");
            if(string.IsNullOrEmpty(input) )
            {
                return;
            }

            MessageBox.Show("Saved as " + Project.GetFileDebug(input));
        }

        /// <summary>
        /// Nothing runs when the date prompt is cancelled; otherwise the chosen date is passed as
        /// the parameter of the bridge actuals command.
        /// </summary>
        public void AskActualsDateAndAdd()
        {
            DateTime? date = getDate("Choose last actuals date");
            if (date != null)
            {
                AddActualsWithDate.Execute(date);
            }
        }

        /// <summary>
        /// Returns null when the dialog result is false or null, since GetValueOrDefault maps null
        /// to false.
        /// </summary>
        private DateTime? getDate( string caption )
        {
            AskForDateForm dialog = new AskForDateForm( caption);

            if (dialog.ShowDialog().GetValueOrDefault())
            {
                return dialog.DateChosen;
            }

            return null; // user aborted
        }

        #region Controlling copy and paste seeing as we currently only do it to make cut and paste of nodes
        /// <summary>
        /// Set false by ClearCommand and true by each copy; while it is false and no cut is
        /// pending, paste does nothing.
        /// </summary>
        private bool _copyAllowed = true;

        private void ClearCutOrCopy()
        {
            _copyAllowed = false;
            ClearCutCache();
        }

        /// <summary>
        /// A new copy cancels any pending cut, so the next paste uses the clipboard rather than
        /// moving cut nodes.
        /// </summary>
        private void CopySelectionCmd()
        {
            _copyAllowed = true;
            ClearCutCache();
            baseCopyCmd.Execute(null);
        }

        /// <summary>
        /// A cut only marks nodes; nothing moves until PasteSelectionCmd, and the copy flag keeps
        /// its value.
        /// </summary>
        private void CutSelectionCmd()
        {
            setCutCache();
        }
        /// <summary>
        /// The cut marks are cleared before the cache is dropped, because setCutInProgress walks
        /// the cached list and finds nothing once it is null.
        /// </summary>
        private void ClearCutCache()
        {
            setCutInProgress(false);
            cutCache = null;
        }

        private void setCutInProgress(bool cutting)
        {
            if (cutCache != null)
            {
                foreach (INode node in cutCache)
                {
                    node.IsBeingCut = cutting;
                }
            }
        }

        /// <summary>
        /// Unmarks the previous cut, copies the selection into a new list so later selection
        /// changes do not alter it, then marks the new nodes as being cut.
        /// </summary>
        private void setCutCache()
        {
            setCutInProgress(false); ;
            cutCache = project.Selection.ToList();
            setCutInProgress(true);
        }
   

    /// <summary>
    /// A pending cut takes precedence over the clipboard; only without one does the bridge paste
    /// run, and then only after a copy has allowed it.
    /// </summary>
    private void PasteSelectionCmd()
    {
        if (cutCache != null)
        {
            pasteCutCache();
        }
        else if (_copyAllowed)
        {
            basePasteCmd.Execute(null);
        }
    }

    /// <summary>
    /// Where cut nodes go depends on how many groups are selected: none sends cut groups to top
    /// level, exactly one receives every cut node, and two or more do nothing and keep the cut
    /// pending. The cache is cleared only after a paste that ran.
    /// </summary>
    private void pasteCutCache()
    {
            if (cutCache == null || project.Selection == null)
                return;

            IEnumerable<IGroupNode> selectedGroups = project.Selection.OfType<IGroupNode>();
            switch (selectedGroups.Count())
            {
                case 0:
                    // all top level
                    pasteCutCacheAsTLG();
                    ClearCutCache();
                    break;

                case 1:
                    // into group
                    pasteCutCacheIntoGroup(selectedGroups.First());
                    ClearCutCache();
                    break;

                default:
                    // ignore
                    break;
            }

        }

    /// <summary>
    /// Only group nodes are detached from their parent and added to the top level; other cut nodes
    /// only lose their cut mark. PushComposite and PopComposite bracket all the moves in one named
    /// undo composite.
    /// </summary>
    private void pasteCutCacheAsTLG()
    {
            UndoManager.Instance.PushComposite( "PasteCutCache");
            foreach (INode node in cutCache)
            {
                if (node is IGroupNode)
                {
                    node.Group?.RemoveChild(node);
                    project.TopLevelNodes.Add(node);
                }
                node.IsBeingCut = false;
            }
            UndoManager.Instance.PopComposite(false);
        }

    /// <summary>
    /// A node equal to the target is skipped, so a group is never moved into itself; each other
    /// node is removed from the top-level list if it is there, then moved into the target. Every
    /// node, skipped or not, loses its cut mark.
    /// </summary>
    private void pasteCutCacheIntoGroup(IGroupNode targetGroup)
    {
            if (cutCache == null || !cutCache.Any())
                return;

            UndoManager.Instance.PushComposite( "PasteCutCache");

            for (int i = 0; i < cutCache.Count; i++)
            {
                var node = cutCache[i];

                if (!node.Equals(targetGroup))
                {
                    if( project.TopLevelNodes.Contains( node ) )
                        project.TopLevelNodes.Remove(node);

                    node.MoveToGroup(targetGroup);
                }

                node.IsBeingCut = false;
            }

            UndoManager.Instance.PopComposite(false);
        }

        /// <summary>
        /// Shows a wait cursor for the whole run. The undo composite is closed in finally even when
        /// unfolding throws; in that case the user is told and the exception goes to telemetry.
        /// </summary>
        private void UnfoldLambdas()
    {
        using (new WaitCursor())
        {
            try
            {

                UndoManager.Instance.PushComposite("UnfoldLambdas");
                LambdaProcessor.Converters.UnfoldOBXVariable.UnfoldProjectLambdas(Project);
                MessageBox.Show("All recursive lambda functions have now been unfolded.");
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show("Sorry there was a problem unfolding the recursive lambda functions. This has been reported to us and we are working on a fix for the issue.");
                FenbeRo.Telemetry.SubmitException(ex);
            }
            finally
            {

                UndoManager.Instance.PopComposite(false);

            }
        }
    }

    /// <summary>
    /// Also raises AutoAddActuals, because that getter reads the project's actuals helper.
    /// </summary>
    public IProject Project
    {
      get => project;
      set
            {
                Set(ref project, value);
                this.RaisePropertyChanged("AutoAddActuals");
            }
    }

    public ReportsControlViewModel ReportsControlViewModel
    {
      get => reportsControlViewModel;
      set => Set(ref reportsControlViewModel, value);
    }
    
    private ProjectReportHandler ProjectReportHandler => ProjectReportHandler.Instance;

        private string _customTitle = "";

        private void OnNumberFormatEditClick()
        {
            EditNumberFormats numberFormatDialog = new EditNumberFormats( project);
            numberFormatDialog.ShowDialog();
        }
    #endregion

    private void DumpProject()
    {
      Project.Dump( true, true);
    }

    /// <summary>
    /// Nothing happens when CreateUndoHistoryWindow is unset or returns null.
    /// </summary>
    private void OpenUndoHistoryMonitor()
    {
      var viewer = CreateUndoHistoryWindow?.Invoke();
      viewer?.Show();
    }

    #region Undo
    /// <summary>
    /// Model updates are paused during undo and then restored to their earlier value rather than to
    /// false, so a pause set by an outer caller survives.
    /// </summary>
    private void Undo()
    {
      bool oldPauseUpdates = ModelMaker.UpdateFlags.PauseUpdates;
      ModelMaker.UpdateFlags.PauseUpdates = true;
      try
      {
        UndoManager.Instance.Undo();
      }
      finally
      {
        ModelMaker.UpdateFlags.PauseUpdates = oldPauseUpdates;
      }
    }

    private bool CanExecuteUndo()
    {
        if (UndoManager.Instance.HasUndos)
            return true;

        return false;
    }
    #endregion Undo

    #region Redo
    private void Redo()
    {
      UndoManager.Instance.Redo();
    }

        private bool CanExecuteRedo()
        {
            if (UndoManager.Instance.HasRedos)
                return true;

            return false;
        }

        #endregion Redo

        /// <summary>
        /// A non-empty custom title wins; otherwise the title is built from the project's file
        /// path, with " (unsaved)" appended while the project is dirty. The constructor's watcher
        /// raises Title when Dirty or FilePath change.
        /// </summary>
        public string Title
        {
            get =>
                string.IsNullOrEmpty(_customTitle) ?
                    "Openbox: " + Project.FilePath + (Project.Dirty ? " (unsaved)": "") : _customTitle;
            set
            {
                _customTitle = value;
                RaisePropertyChanged("Title");
            }
        }

    private void BeginEditNodeName()
    {
      ProjectReportHandler.Instance.EditNameOfSelectedNode();
    }

    private void BeginEditEquationFromKeyPress()
    {
        BeginEditEquation(true);
    }
    /// <summary>
    /// Starts formula editing for the first selected item; an empty selection does nothing. The
    /// three built-in time-setting nodes are edited through the time settings dialog instead, with
    /// the bar disabled and showing their formula. The period-number node asks for confirmation,
    /// and any answer but Yes disables the bar and stops. Otherwise the bar is enabled if needed,
    /// which loads the node's formula, and IsEditingEquation is set.
    /// </summary>
    private void BeginEditEquation( bool moveCaretToEnd)
    {
        if (this.project.Selection == null || this.project.Selection.Any() == false)
        {
            return;
        }
        IEquationNode timeIENode = Project.Selection[0] as IEquationNode;
        if (timeIENode.IsBuiltInTimeNode)
        {
            if ((timeIENode.StandardName == StandardNameEnum.ModelPeriodStart)
                || (timeIENode.StandardName == StandardNameEnum.ModelPeriodEnd)
                || (timeIENode.StandardName == StandardNameEnum.MonthsPerPeriod))
            {
                FormulaBarEnabled = false;
                mainScreenProxy.ShowTimeSettings();
                // Disabling the bar cleared the edited node, so this formula is shown for display
                // only and cannot be accepted.
                var temp = EquationNodeToTextDocument(timeIENode);
                FormulaDocument = temp;
                return;
            }

            if (timeIENode.StandardName == StandardNameEnum.PeriodNumber && !shownPeriodNumberMessage)
            {

                if (MessageBox.Show("Editing the formula for the Period Number can have unexpected effects or cause errors. Are you sure you want to do this?", "Openbox", MessageBoxButtons.YesNo) != DialogResult.Yes)
                {
                    FormulaBarEnabled = false;
                    return;
                }
                shownPeriodNumberMessage = true;
            }
        }

        // Enabling only when off matters because the FormulaBarEnabled setter reloads
        // FormulaDocument from the node each time, which would replace text already in the bar.
        if( FormulaBarEnabled == false)
            FormulaBarEnabled = true;

        MoveCaretToEnd = moveCaretToEnd;

        // The period-number flag is cleared after each begin that gets this far.
        shownPeriodNumberMessage = false;
        IsEditingEquation = true;
    }

        public bool MoveCaretToEnd { get; set; }

        /// <summary>
        /// Allowed only in full mode, when not already editing, and with exactly one selected item
        /// that is an equation node.
        /// </summary>
        private bool CanBeginEditEquation() =>
            FullMode && !IsEditingEquation && Project.Selection.Count == 1
            && Project.Selection[0] is IEquationNode;

        private void EndEditEquation()
        {
            IsEditingEquation = false;
        }

        /// <summary>
        /// Captures the typed text before validation, then validates it against the edited node
        /// inside an undo composite. On success editing ends and the composite is closed with
        /// false. On failure it is closed with true and a new document holding the captured text
        /// goes into the bar, so the input is kept and editing continues. Without a document or an
        /// edited node nothing happens.
        /// </summary>
        private void AcceptEquation()
        {
            if (formulaDocument == null || nodeWithEqnBeingEdited == null)
                return;

            var doc = formulaDocument.Text;

            UndoManager.Instance.PushComposite("AcceptEquation");

            if (project.ValidateEquation(formulaDocument.Text, nodeWithEqnBeingEdited, false, false))
            {
                EndEditEquationCommand.Execute(null);
                UndoManager.Instance.PopComposite(false);
            }
            else
            {
                UndoManager.Instance.PopComposite(true);
                FormulaDocument = new ICSharpCode.AvalonEdit.Document.TextDocument(doc);
            }
        }

        /// <summary>
        /// Puts the node's stored formula back into the bar before editing ends, discarding typed
        /// text; with no edited node only the edit ends.
        /// </summary>
        private void CancelEquation()
        {
            if (nodeWithEqnBeingEdited != null)
                FormulaDocument = EquationNodeToTextDocument(nodeWithEqnBeingEdited);
            EndEditEquationCommand.Execute(null);
        }
        
    #region View mode toggle
    public bool RootDockPanelEnabled { get => _rootDockPanelEnabled; set => Set(ref _rootDockPanelEnabled, value); }
        private bool _rootDockPanelEnabled;

        /// <summary>
        /// Always true, so view toggling is never disabled.
        /// </summary>
        private bool CanExecuteToggleViewMode()
    {
        return true;
    }

    /// <summary>
    /// 0 Kanban 1 Diagram
    /// </summary>
    public int MainViewSelectionIndex { get => _mainViewSelectionIndex;
      set {
        Set(ref _mainViewSelectionIndex, value);
                // Returning to index 0, the Kanban tab, also brings the first selected equation
                // node into view with its groups unfolded.
                if (value == 0)
                {
                    var toBringIn = project.SelectedEquationNodes.FirstOrDefault();
                    if (toBringIn != null)
                        ProjectReportHandler.BringIntoView(toBringIn, true);
                }
            }
    }
        private int _mainViewSelectionIndex;

        /// <summary>
        /// 1 - index flips between 0 and 1. The wait cursor is reset by a Background-priority
        /// dispatcher callback, which runs only after the higher-priority work queued by the switch
        /// has finished.
        /// </summary>
        public void ToggleViewMode()
    {
        Mouse.OverrideCursor = Cursors.Wait;
        MainViewSelectionIndex = 1 - MainViewSelectionIndex;
            Dispatcher.CurrentDispatcher.InvokeAsync(delegate //wait until UI is free to to the busy cursor
            {

                Mouse.OverrideCursor = Cursors.Arrow;
          }, DispatcherPriority.Background);

    }
    
    /// <summary>
    /// CurrentViewMode acts only on a real change, so stepping through None, which clears the
    /// child, and back to Focus forces a new focus view model to be built.
    /// </summary>
    public void RefreshFocus()
    {
      if( CurrentViewMode == ViewMode.Focus)
      {
        CurrentViewMode = ViewMode.None;
        CurrentViewMode = ViewMode.Focus;
      }
    }
    #endregion View mode toggle

    private void AssertNodeColours()
    {

    }
    private void SetDebugNodeColours()
    {

    }

    private void ForceUpdateNodeColour()
    {

    }

        /// <summary>
        /// False when there is no project or no result handler.
        /// </summary>
        public bool PreviewHasChanges =>
            project == null || project.ResultHandler == null ? false : project.ResultHandler.HasChanges;

        #region Flags, Indices & Discounts
        public void RefreshFlags()
        {
            Flags.Refresh();
        }

        public void RefreshIndices()
        {
            Indices.Refresh();
        }

        public void RefreshDiscounts()
        {
            Discounts.Refresh();
        }

        #endregion //Flags, Indices & Discounts

        #region Problems List
        /// <summary>
        /// Clears every user suppression and rebuilds the list with all problems included.
        /// </summary>
        private void ShowAllProblems()
        {
            project.ProblemsSuppressedByUser.Clear();
            ValidationProblemsFound = convertToProblems(project.ProblemsFound, true);
        }

        /// <summary>
        /// Only problems above Info severity can be hidden, so the command is enabled when any
        /// selected problem is above Info.
        /// </summary>
        private bool CanExecuteHideSelectedProblems()
        {
            return SelectedProblems.Any(p => p.Severity != Severity.Info);
        }

        /// <summary>
        /// Iterates over a copy so the loop does not depend on SelectedProblems staying unchanged
        /// while items leave the bound list. Each hidden problem is stored as location, tab,
        /// description, the same key convertToProblems builds from FriendlyWhere and Message, so it
        /// stays hidden on the next refresh.
        /// </summary>
        private void HideSelectedProblems()
        {
            foreach (var problem in new List<ProblemToDisplay>(SelectedProblems))
            {
                if (problem.Severity != Severity.Info)
                {
                    ValidationProblemsFound.Remove(problem);
                    project.ProblemsSuppressedByUser.Add(problem.Location + "\t" + problem.Description);
                }
            }
        }

        private void CloseProblemsList()
        {
            ValidationWindowWidth = "1";
        }

        /// <summary>
        /// Writes one problem per line, using each item's string form, to saveName with its
        /// extension replaced by .csv. An empty name or an empty list shows a message and writes
        /// nothing; write errors are caught and shown to the user.
        /// </summary>
        private void SaveListAsCsv( string saveName, IEnumerable<ProblemToDisplay> data)
        {
             if (string.IsNullOrEmpty(saveName))
            {
                MessageBox.Show("Invalid file name or data.", "Error");
                return;
            }
            if (data == null || !data.Any())
            {
                MessageBox.Show("There are no issues with this model so cannot create a CSV of issues.");
                return;
            }

            string fileName = Path.ChangeExtension(saveName, ".csv");
            
  
            try
            {
                string csvData = string.Join(Environment.NewLine, data);
                System.IO.File.WriteAllText(fileName, csvData);
                MessageBox.Show("Issues saved successfully as " + fileName, "Success");
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while saving the file: " + ex.Message, "Error");
            }
        }

        #endregion Problems List


        /// <summary>
        /// Always collapsed.
        /// </summary>
        public Visibility ShowDeveloperTab
        {
            get
            {
                return Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Runs when the project's ProblemsFound changes. The list is rebuilt without
        /// user-suppressed entries; if any remain the pane is widened to at least 530, so 300
        /// becomes 530 while 700 stays, and if none remain it collapses to 1.
        /// </summary>
        private void RefreshAndShowValidationWindow()
        {
          ValidationProblemsFound = convertToProblems(project.ProblemsFound);
          if(ValidationProblemsFound.Any())
          {
            if(_validationWindowWidth < defaultValidationWindowWidth )
            {
              ValidationWindowWidth = "530";
            }
          }
          else
          {
            ValidationWindowWidth = "1";
          }
        }

        /// <summary>
        /// Each problem is keyed as FriendlyWhere, tab, Message and checked against the suppression
        /// list; suppressed ones are skipped unless the flag asks for them. A null input gives an
        /// empty collection rather than null.
        /// </summary>
        private ObservableCollection<ProblemToDisplay> convertToProblems(List<IProblem> problemsFound,
            bool includeProblemsPreviouslyHiddenByUser = false)
        {
            ObservableCollection<ProblemToDisplay> convertedProblems = new ObservableCollection<ProblemToDisplay>();

            if (problemsFound != null)
            {
                foreach (var p in problemsFound)
                {
                    if (!project.ProblemsSuppressedByUser.Contains(p.FriendlyWhere + "\t" + p.Message) || includeProblemsPreviouslyHiddenByUser)
                        convertedProblems.Add(new ProblemToDisplay(p.Severity, p.FriendlyWhere, p.Message));
                }
            }

            return convertedProblems;
        }

        private ObservableCollection<ProblemToDisplay> _validationProblemsFound;
        public ObservableCollection<ProblemToDisplay> ValidationProblemsFound { get => _validationProblemsFound;
            set
            {
                Set(ref _validationProblemsFound, value);
            }
        }
        private List<ProblemToDisplay> _selectedProblems = new List<ProblemToDisplay>();
        public List<ProblemToDisplay> SelectedProblems
        {
            get => _selectedProblems;
            set
            {
                Set(ref _selectedProblems, value);
            }
        }

        private int _validationWindowWidth = 1;
        /// <summary>
        /// Stored as an int but exposed as a string for binding; the setter uses int.Parse, so a
        /// non-numeric value throws FormatException.
        /// </summary>
        public string ValidationWindowWidth { get => _validationWindowWidth.ToString(); set
            {
                this._validationWindowWidth = int.Parse(value);
                RaisePropertyChanged("ValidationWindowWidth");
            } }

        private int _aiWindowWidth = 1;

        public string AIWindowWidth
        {
          get => _aiWindowWidth.ToString();
          set
          {
            this._aiWindowWidth = int.Parse(value);
            RaisePropertyChanged("AIWindowWidth");
          }
        }

        /// <summary>
        /// Derived from the AI pane width, open when above 1; the setter throws, so any binding to
        /// it must be one-way.
        /// </summary>
        public bool AIWindowVisible {
          get => _aiWindowWidth > 1;
          set =>
            throw new InvalidOperationException();
        }

        public bool AIReviewLicensed { get; set; }
        public bool AIBuildLicensed { get; private set; }

        #region dialog box causes form to refresh which selects first equationNode element
        public System.Windows.Visibility ShowFromExcelMenu
        {
            get { return Visibility.Visible; }
        }

        private System.Windows.Visibility _showFromExcelMenu = Visibility.Collapsed;

        public bool ShowInExcelEnabled => true;

        private void Selection_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            selectionChanged();
        }

        /// <summary>
        /// Each selection change recomputes the formula bar state and makes the view toggle command
        /// re-query CanExecute.
        /// </summary>
        private void selectionChanged()
        {
            UpdateFormulaBarEnabled();
            ToggleViewModeCommand.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Acts only with exactly one selected item: an equation node's current formula is reloaded
        /// into the bar, and its counterflow indicators are refreshed through the cached Kanban
        /// view model's lookup of that node.
        /// </summary>
        private void Project_SelectedEquationNodeFormulaUpdated(object sender, EventArgs args)
        {
            if (this.Project.Selection == null || this.Project.Selection.Count != 1)
            {
                return;
            }

            IEquationNode selEqn = this.Project.Selection.First() as IEquationNode;
            if (selEqn != null)
            {
                FormulaDocument = EquationNodeToTextDocument(selEqn);
            }

            if (this.CachedKanBanViewModel.TryFindViewModel(selEqn) is EquationNodeViewModel vm)
            {
                UpdateEquationCounterflowIndicators(vm);
            }
        }

        #region mode independent updates

        /// <summary>
        /// Report line items are skipped; for other nodes the four counterflow properties are
        /// raised again so their bindings re-read them.
        /// </summary>
        private void UpdateEquationCounterflowIndicators(EquationNodeViewModel equationNodeViewModel)
        {
            if (!equationNodeViewModel.Model.IsReportLineItem)
            {
                equationNodeViewModel.RaisePropertyChanged(nameof(equationNodeViewModel.HasVerticalCounterflows));
                equationNodeViewModel.RaisePropertyChanged(nameof(equationNodeViewModel.HasHorizontalCounterflows));
                equationNodeViewModel.RaisePropertyChanged(nameof(equationNodeViewModel.HasCounterflows));
                equationNodeViewModel.RaisePropertyChanged(nameof(equationNodeViewModel.CounterflowTooltip));
            }
        }

        #endregion mode independent updates

        /// <summary>
        /// With a single selected equation node, a sum-of-above node shows its report-line formula
        /// with the bar disabled, and any other node enables the bar. Any other selection disables
        /// it. A sum-of-above node whose formula comes back empty leaves the bar as it was.
        /// </summary>
        private void UpdateFormulaBarEnabled()
        {
            if ((Project.Selection.Count == 1) && (Project.Selection[0] is IEquationNode))
            {
                var singleSelectedNode = Project.Selection[0] as IEquationNode;
                if (singleSelectedNode.IsSumOfAbove)
                {
                    var formula = grabSumOfAboveFormula(singleSelectedNode);
                    if (!string.IsNullOrEmpty(formula))
                    {
                        // Enabling then disabling clears nodeWithEqnBeingEdited, so the formula
                        // set next is for display and cannot be accepted.
                        FormulaBarEnabled = true;
                        FormulaBarEnabled = false;
                        FormulaDocument = new ICSharpCode.AvalonEdit.Document.TextDocument(formula);
                        return;
                    }
                }
                else
                {
                    FormulaBarEnabled = true;
                    return;
                }
            }
            else
            {
                FormulaBarEnabled = false;
            }
        }

        /// <summary>
        /// With a single report line its formula is used; with several, the one selected line's
        /// formula is used; otherwise a fixed message is returned and shown in the bar as text.
        /// </summary>
        private static string grabSumOfAboveFormula(IEquationNode singleSelectedNode)
        {
            if (singleSelectedNode.ReportLines.Count() == 1)
            {
                return singleSelectedNode.ReportLines.First().EquationLocal;
            }

            var selectedReportLines = singleSelectedNode.ReportLines.Where(x => x.Selected);
            if (selectedReportLines.Count() == 1)
            {
                return selectedReportLines.First().EquationLocal;
            }

            return "Could not determine which report line was selected";
        }

        #endregion dialog box causes form to refresh which selects first equationNode element

        /// <summary>
        /// Viewer mode needs a proxy that reports it; with no proxy the view model runs in full
        /// mode.
        /// </summary>
        public bool ViewerMode => mainScreenProxy != null && mainScreenProxy.ViewerMode;

        public Visibility ViewerMenuVisibility => ViewerMode ? Visibility.Visible : Visibility.Collapsed;

        public Visibility FullMenusVisibility => FullMode ? Visibility.Visible : Visibility.Collapsed;

        public bool FullMode => !ViewerMode;

        /// <summary>
        /// Undoes the constructor's two event subscriptions and disposes the child view models it
        /// created.
        /// </summary>
        public void Dispose()
        {
            project.SelectedEquationNodeFormulaUpdated -= Project_SelectedEquationNodeFormulaUpdated;
            project.Selection.CollectionChanged -= Selection_CollectionChanged;
            cachedKanBanViewModel?.Dispose();
            flags?.Dispose();
            indices?.Dispose();
            discounts?.Dispose();
            ReportHeadingFormats?.Dispose();
        }

        /// <summary>
        /// Brings the first non-null selected node into view on the Kanban board; exceptions are
        /// reported to telemetry rather than thrown, as this runs from the dispatcher when Kanban
        /// mode is set.
        /// </summary>
        void dt()
        {
            try
            {
                var currentNodeToFocus = ProjectReportHandler.Instance?.Project?.Selection.Where(f=>f != null)?.FirstOrDefault();

                if (currentNodeToFocus != null)
                {
                    BringIntoViewOnKanBan(currentNodeToFocus, true);
                }

            }
            catch (Exception ex)
            {
                FenbeRo.Telemetry.SubmitException(ex);
            }
        }
        #region Cache Kanban and Focus View

        public GalaSoft.MvvmLight.ViewModelBase ChildViewModel
    {
        get => childViewModel;
      
        set => Set(ref childViewModel, value);
    }

        /// <summary>
        /// Pushes the zoom into the current child as its Scale; the view mode switches assign
        /// ChildZoom to itself so a newly shown child takes the current zoom.
        /// </summary>
        public double ChildZoom
        {
        get => childZoom; 
        
        set
      {
                Set(ref childZoom, value);
                if (ChildViewModel is KanBanViewModel kanban)
                {
                    kanban.Scale = ChildZoom;
                }
                else if (ChildViewModel is FocusViewViewModel focus)
                {
                    focus.Scale = ChildZoom;
                }
      }
    }

        private double childZoom = 1.0d;

    private GalaSoft.MvvmLight.ViewModelBase childViewModel;

    public KanBanViewModel CachedKanBanViewModel
    {
      get => cachedKanBanViewModel;
      set => Set(ref cachedKanBanViewModel, value);
    }


    public DiagramViewModel DiagramViewModel
    {
      get => diagramViewModel;
      set => Set(ref diagramViewModel, value);
    }



    public FocusViewViewModel DynamicFocusViewViewModel
    {
      get => dynamicFocusViewViewModel;
      set => Set(ref dynamicFocusViewViewModel, value);
    }

    /// <summary>
    /// Only Kanban mode shows this view, and FocusViewVisibility only Focus mode, so in
    /// FocusUltimatePrecedents both are hidden.
    /// </summary>
    public Visibility KanBanViewVisibility =>
        (CurrentViewMode == ViewMode.Kanban) ?
               Visibility.Visible : Visibility.Hidden;


    public Visibility FocusViewVisibility =>
        (CurrentViewMode == ViewMode.Focus) ?
        Visibility.Visible : Visibility.Hidden; // animates better than collapsed


    private KanBanViewModel cachedKanBanViewModel = null;
    private DiagramViewModel diagramViewModel;
    private FocusViewViewModel dynamicFocusViewViewModel = null;
    private bool _isFocusViewOn = false;

        /// <summary>
        /// Only a real change runs the switch, which also makes WPF re-query every command's
        /// CanExecute. Kanban mode creates the Kanban and diagram view models on first use and
        /// reuses them afterwards, drops the focus view model, reapplies the zoom, raises both
        /// visibility properties, then brings the selection into view. Both focus modes build a
        /// fresh focus view model; any other mode leaves no child.
        /// </summary>
        public ViewMode CurrentViewMode
    {
      get => currentViewMode;
      set
      {
        if (Set(ref currentViewMode, value))
        {
          CommandManager.InvalidateRequerySuggested();
          switch (value)
          {
            case ViewMode.Kanban:
              if (CachedKanBanViewModel == null)
              {
                CachedKanBanViewModel = new KanBanViewModel(Project, this);
                // The Kanban view model gets these commands from this instance, so
                // InitializeCommands must have run before Kanban mode is first set.
                CachedKanBanViewModel.AddItemCommand = AddItemCommand;
                CachedKanBanViewModel.AddBalanceCommand = AddBalanceCommand;
                CachedKanBanViewModel.ValidateCommand = ValidateCommand;
              }

                            if (DiagramViewModel == null)
                            {
                                DiagramViewModel = new DiagramViewModel(Project, this);
                            }
                            DynamicFocusViewViewModel = null;
              ChildViewModel = CachedKanBanViewModel;
                            // reapply current zoom
                            this.ChildZoom = this.ChildZoom;

                            RaisePropertyChanged("KanBanViewVisibility");
              RaisePropertyChanged("FocusViewVisibility");

                            // Invoke waits until dt has run at ApplicationIdle priority, after the
                            // pending layout work.
                            Dispatcher.CurrentDispatcher.Invoke(new Action(dt), DispatcherPriority.ApplicationIdle);


                            break;

            case ViewMode.Focus:
              SwitchToFocusMode( false);
              break;

            case ViewMode.FocusUltimatePrecedents:
              SwitchToFocusMode( true);
              break;

            default:
              ChildViewModel = null;
              break;
          }
        }
      }
    }

        /// <summary>
        /// Turning on needs exactly one selected equation node, otherwise a message is shown and
        /// the flag stays off; a null collection fails the check too. All nodes are made visible
        /// before focus mode starts. Any exception returns without storing the new value, so the
        /// flag changes only after a successful switch.
        /// </summary>
        public bool IsFocusViewOn { get => _isFocusViewOn; set
            {
                try
                {
                  if(value)
                  {
                    if( Project.SelectedEquationNodes?.Count !=1)
                    {
                      System.Windows.MessageBox.Show("You need to select the item you want to focus on.", "Openbox");
                      return;
                  }
                    ShowAllNodesCommand.Execute(null);

                  CurrentViewMode = ViewMode.Focus;

                  }
                  else
                  {
                    CurrentViewMode = ViewMode.Kanban;
                }
                }
                catch(Exception)
                {
                    return;
                }

                _isFocusViewOn = value;
                RaisePropertyChanged("IsFocusViewOn");
        }
    }

        public bool ShowReport
        {
            get => _showReport;
            set
            {
                _showReport = value;
                RaisePropertyChanged("ShowReport");
            }
        }

        public bool IsPreviewOn
    {
      get => _isPreviewOn;
      set
      {
        _isPreviewOn = value;
        RaisePropertyChanged("IsPreviewOn");
      }
    }

    /// <summary>
    /// Builds a new focus view model on every switch and reapplies the zoom. The host control is
    /// attached before the selected equation node from ProjectReportHandler becomes its subject,
    /// and other view models are told of the switch last, after both visibility properties have
    /// been raised.
    /// </summary>
    private void SwitchToFocusMode( bool showUltimatePrecedents)
    {
      FocusViewViewModel focusViewVM = new FocusViewViewModel( this, Project, showUltimatePrecedents);

      DynamicFocusViewViewModel = focusViewVM;
      ChildViewModel = focusViewVM;

            // reapply the current zoom
            this.ChildZoom = this.ChildZoom;

      MainWindowControl kanbanV = ProjectReportHandler.Instance.MainWindowServiceProvider.MainWindowControl;     

      focusViewVM.HACK_HostContainer = kanbanV; // to expose focus view control as a property
      focusViewVM.FocusIEquationNode(ProjectReportHandler.Instance.SelectedEquationNode);

      RaisePropertyChanged("KanBanViewVisibility");
      RaisePropertyChanged("FocusViewVisibility");

      focusViewVM.TellEveryoneSwitchingToFocusMode();

    }

    #endregion Cache Kanban and Focus View

    public SpreadsheetPreviewViewModel SpreadsheetPreviewViewModel { get; private set;}
        
    /// <summary>
    /// Enabling takes the first selected item as the edited node and disabling clears it; either
    /// way FormulaDocument is reloaded from that node, so disabling leaves an empty document.
    /// </summary>
    public bool FormulaBarEnabled
    {
      get => formulaBarEnabled;
      set
      {
        // The previewtextBox can't transfer the formula if it's not enabled
        Set(ref formulaBarEnabled, value);

        //prepare instantly because by the time 'OnPropertyChanged' fires
        // Project.Selection will have changed

        if (value)
        {
          nodeWithEqnBeingEdited = (IEquationNode)Project?.Selection.FirstOrDefault();
        }
        else
        {
          nodeWithEqnBeingEdited = null;
        }

        FormulaDocument = EquationNodeToTextDocument(nodeWithEqnBeingEdited);
      }
    }

    /// <summary>
    /// Builds the bar text for a node; a null node or empty formula gives an empty document. Date
    /// inputs and placeholders hold an OLE Automation day number, parsed as an int and shown as a
    /// long date; a non-integer value, one outside int range or one FromOADate rejects is shown as
    /// raw text and reported.
    /// </summary>
    private static ICSharpCode.AvalonEdit.Document.TextDocument EquationNodeToTextDocument(IEquationNode node)
    {
            ICSharpCode.AvalonEdit.Document.TextDocument candidate = null;
            if (node == null || string.IsNullOrEmpty(node.EquationLocal))
            {
                candidate = new ICSharpCode.AvalonEdit.Document.TextDocument();
            }
            else
            {
                var eqn = node.EquationLocal;
                if(node.IsDate && (node.IsInput || node.IsPlaceholder))
                {
                    try
                    {
                        DateTime aDate = DateTime.FromOADate(int.Parse(eqn));
                        candidate = new ICSharpCode.AvalonEdit.Document.TextDocument(aDate.ToLongDateString());
                    }
                    catch (FormatException)
                    {
                        candidate = new ICSharpCode.AvalonEdit.Document.TextDocument(eqn);
                        Telemetry.SubmitIssue("There was a problem with the formula " + eqn + " which claimed to be a date");
                    }
                    catch (Exception e) when (e is OverflowException || e is ArgumentException)
                    {
                        candidate = new ICSharpCode.AvalonEdit.Document.TextDocument(eqn);
                        Telemetry.SubmitIssue("There was a problem with the formula " + eqn + " which claimed to be a date");
                    }
                }
                else
                    candidate = new ICSharpCode.AvalonEdit.Document.TextDocument(eqn);
            }
            return candidate;
    }


    /// <summary>
    /// Exceptions raised during the change notification go to telemetry instead of reaching the
    /// caller.
    /// </summary>
    public ICSharpCode.AvalonEdit.Document.TextDocument FormulaDocument
    {
      get => formulaDocument;
      set
      {
                try
                {
                    Set(ref formulaDocument, value);
                }
                catch( Exception ex)
                {
                    Telemetry.SubmitException(ex);
                }
            }
    }
    

        /// <summary>
        /// Ending an edit clears the help text, leaves click-to-insert mode and lets the preview
        /// editor take back its formula.
        /// </summary>
        public bool IsEditingEquation
    {
      get => isEditingEquation;
      set
      {
        Set(ref isEditingEquation, value);
        if (value == false)
        {
         FormulaHelpText = "";
                    KanBanViewModel.Instance.InClickToInsertNameMode = false;

                    Get_SpreadsheetPreview().EnhancedEditor?.checkForTransferBackToPreview();
        }
      }
    }

    public FlagsViewModel Flags { get => flags; set => Set(ref flags, value); }

    public IndexViewModel Indices { get => indices; set => Set(ref indices, value); }

    public DiscountViewModel Discounts { get => discounts; set => Set(ref discounts, value); }

    public MainToolBarViewModel MainToolBar { get => mainToolBar; set => Set(ref mainToolBar, value); }

    /// <summary>
    /// Read from the project on each access, not cached here.
    /// </summary>
    public IList<ICSharpCode.AvalonEdit.CodeCompletion.ICompletionData> VariablesListForAutoCompletion
      => project.VariablesListForAutoCompletion;

        public IList<ICSharpCode.AvalonEdit.CodeCompletion.ICompletionData> DimensionListForAutoCompletion
        => project.DimensionsListForAutoCompletion;

        public void GetVariablesAndDimensions_ListForAutoCompletion(out IList<ICSharpCode.AvalonEdit.CodeCompletion.ICompletionData> variableNames, out IList<ICSharpCode.AvalonEdit.CodeCompletion.ICompletionData> dimensionNames)
        {
            variableNames = VariablesListForAutoCompletion;
            dimensionNames = DimensionListForAutoCompletion;
        }

        public bool GetIsEditingEquation()
        {
            return IsEditingEquation;
        }

        /// <summary>
        /// Inserts a name at a position and restarts editing around it. Positions at or past the
        /// end are clamped to the length, and the issue report shows the clamped value. The new
        /// text is captured, the bar is disabled and re-enabled through BeginEditEquation, which
        /// reloads the stored formula, then the captured text is put back and the caret is asked to
        /// move past the name: "Cost" inserted at 5 moves it to 9.
        /// </summary>
        public void InsertTextInFormulaDoc(string nameToInsert, int whereToInsert)
        {

            if (whereToInsert >= formulaDocument.TextLength)
            {
                whereToInsert = formulaDocument.TextLength;
                Telemetry.SubmitIssue( "Tried to insert at position " + whereToInsert + " in formula " + formulaDocument.Text);
            }

            formulaDocument.Insert(whereToInsert, nameToInsert);
            string eqn = formulaDocument.Text;
            
            KanBanViewModel.Instance.InClickToInsertNameMode = false;

            FormulaBarEnabled = false;
            IsEditingEquation = false;

            BeginEditEquation(false);

            FormulaDocument = new ICSharpCode.AvalonEdit.Document.TextDocument( eqn);

            RequestMoveCaret?.Invoke(this, new CaretMoveEventArgs(whereToInsert + nameToInsert.Length));
        }

        /// <summary>
        /// Scans the trimmed key from the right, counting ')' up and '(' down until the count is
        /// back to zero, and returns the tail from that '('. For Sales("East") the scan stops at
        /// the '(' and returns ("East"). A key not ending in ')' leaves the count at zero after one
        /// step and returns only its last character; an unbalanced key gives an empty string.
        /// </summary>
        private static string findPairedClosingBracketed( string key)
        {
            if (string.IsNullOrEmpty(key))
                return "";

            string truncKey = key.Trim();

            int i = truncKey.Length - 1;
            int bracketCount = 0;
            do
            {
                if (truncKey.Substring(i, 1) == ")")
                    ++bracketCount;
                if (truncKey.Substring(i, 1) == "(")
                    --bracketCount;
                --i;
            }
            while (i > 0 && bracketCount > 0);

            if( bracketCount == 0)
                return truncKey.Substring(i + 1);

            return "";
        }

        /// <summary>
        /// Strips a trailing bracketed element list, so Sales("East") gives Sales. A tail shorter
        /// than three characters, as for a key without a closing bracket, yields an empty string;
        /// TrimEnd with an empty char array removes trailing white space.
        /// </summary>
        private static string getItemNameStripElems(string key)
        {
            string keyStart = findPairedClosingBracketed(key);
            if (string.IsNullOrEmpty(keyStart) || keyStart.Length < 3)
                return "";

            return key.Substring(0, key.LastIndexOf(keyStart)).TrimEnd(new char[]{});
        }

        /// <summary>
        /// Looks the node up by name with spaces and square brackets trimmed, then with any
        /// bracketed element list removed; unknown names return false. The node becomes the only
        /// selection and the diagram tab is shown, or refreshed when it is already showing.
        /// </summary>
        internal bool FocusOn(string precedentName)
    {
      if( Project == null)
            return false;

      if (string.IsNullOrEmpty(precedentName))
        return false;

            string cleaner = precedentName.Trim().Trim(new char[] { '[', ']' });
            IEquationNode fst = Project.FindEqnNodeByName(cleaner, false, true);

            if (fst == null)
            {
                string item = getItemNameStripElems(cleaner).Trim();
                fst = Project.FindEqnNodeByName(item, false, true);

                if (fst == null)
                    return false;
            }

      Project?.ClearSelection();
            fst.Selected = true;

      if (MainViewSelectionIndex == 1)
            {
        DiagramViewModel?.Refresh();
            }
            else
            {

        MainViewSelectionIndex = 1;

            }

      return true;
        }

    public MainWindowViewModel(IProject project, bool AIReviewLicenseOK, IMainScreenProxy mainScreenProxy = null)
        {
            Project = project;
      // Must be assigned before InitializeCommands, because ViewerMode reads it.
      this.mainScreenProxy = mainScreenProxy;
      AIReviewLicensed = AIReviewLicenseOK;
      project.SelectedEquationNodeFormulaUpdated += Project_SelectedEquationNodeFormulaUpdated;
      project.Selection.CollectionChanged += Selection_CollectionChanged;

                // Every property name the watcher reports is raised unchanged on this view model,
                // and three names get extra handlers.
                _propertyWatcher = new WeakPropertyWatcher<IProject>(project, (m, p) => RaisePropertyChanged(p))
                    // Project has no INPC and Title is constructed, so we need to manually detect for changes
                    .RegisterHandler(_ => _.Dirty, m => RaisePropertyChanged(nameof(Title)))
                    .RegisterHandler(_ => _.ProblemsFound, m => RefreshAndShowValidationWindow())
                    .RegisterHandler(_ => _.FilePath, m => RaisePropertyChanged(nameof(Title)));

        ReportsControlViewModel = new ReportsControlViewModel(project, mainScreenProxy,this);

            InitializeCommands();
            _reportHeadingFormats = project.ReportHeadingFormats;
            this.ReportHeadingFormats = new ReportHeaderFormatViewModel(project, _reportHeadingFormats);
            try
            {
                // These take the flag, index and discount commands created just above; an
                // ArgumentNullException from any of them is swallowed, leaving that view model and
                // the ones after it unset.
                Flags = new FlagsViewModel(project, NewFlagCommand, SetFlagCommand);
                Indices = new IndexViewModel(project, NewIndexCommand, SetIndexCommand);
                Discounts = new DiscountViewModel(project, NewDiscountFactorCommand, SetDiscountCommand);
            }
            catch (ArgumentNullException)
            {

            }

            MainToolBar = new MainToolBarViewModel(this);

      SpreadsheetPreviewViewModel = new SpreadsheetPreviewViewModel(this);
            // Set last, because Kanban mode builds the Kanban view model from the project and from
            // commands assigned above.
            CurrentViewMode = ViewMode.Kanban;
        }

        /// <summary>
        /// Leaves the project, commands and child view models unset.
        /// </summary>
        public MainWindowViewModel( )
    {
        }
  }
}
