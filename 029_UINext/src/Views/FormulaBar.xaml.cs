/*
 * Lets the user edit an equation in an AvalonEdit editor, with syntax highlighting loaded from an
 * embedded XSHD resource and a small autocomplete state machine. The `autoMode` value records what
 * the caret is in: a function, a variable, a subscript, an array or plain text. Caret moves,
 * clicks and typed characters change that mode and open or close a `CompletionWindowUpgraded`
 * filled with variable names, dimension names or functions. Focus and key events call the view
 * model through `IMainWindowVmServiceProvider`: name lists are fetched on focus, editing begins on
 * keyboard focus, and the equation is accepted on Return or when focus leaves. `AutoCompleteLists`
 * builds the function dictionary lazily, the first time it is read.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml;
using ICSharpCode.AvalonEdit;
using ICSharpCode.AvalonEdit.CodeCompletion;
using ICSharpCode.AvalonEdit.Editing;
using ICSharpCode.AvalonEdit.Highlighting;
using ICSharpCode.AvalonEdit.Highlighting.Xshd;
using FenbeRo;
using UINext.Helpers;
using UINext.Services.VmServiceProvider;
using UINext.ViewModels;
using UINext.Views.Controls;

namespace UINext.Views
{
/// <summary>
/// The control responsible for the equation editing of a stock, rate or equation.
/// Based on the AvalonEditor.xaml sample.
/// </summary>
public partial class FormulaBar : IDisposable
{
    #region Private Fields

    /// <summary>
    /// Variable names from the view model, refreshed in `MainTextEditor_GotFocus`; shown after `[`.
    /// While this is null, `makeCodeCompletion` opens a window with no added items.
    /// </summary>
    [ThreadStatic]
    private IList<ICompletionData>? _variableNames;

    /// <summary>
    /// Dimension names shown after a `"`; in `none` mode, `TextArea_TextEntered` opens this list
    /// only when it holds at least one name.
    /// </summary>
    [ThreadStatic]
    private IList<ICompletionData>? _dimensionNames;

    /// <summary>
    /// Current autocomplete state; set it through the `autoMode` property so that the function
    /// tooltip is closed on every change.
    /// </summary>
    private EAutoCompleteMode _autoMode = EAutoCompleteMode.none;

    /// <summary>
    /// The open completion window, or null; cleared by its Closed event, by `leaveAutoCompleteMode`
    /// and by `insertedText`.
    /// </summary>
    private CompletionWindowUpgraded? _completionWindow;
    /// <summary>
    /// Set when a completion was inserted by Return, so the key-up of that same Return does not
    /// take focus from the editor; `TextArea_PreviewKeyUp` reads it and resets it.
    /// </summary>
    private bool _insertionRequestCompletedOnEnter;
    #endregion

    #region Constructor

    public FormulaBar()
    {
        InitializeComponent();

        var language = CultureInfo.CurrentCulture.TwoLetterISOLanguageName;

        // This sets syntax highlighting for equations.
        MainTextEditor.SyntaxHighlighting = LoadHighlightingDefinition(@"OBXSyntaxHighlighting_EN.xshd");

        // Caret moves can open the function list at offset 0, and each move is reported to the
        // view model.
        MainTextEditor.TextArea.Caret.PositionChanged += Caret_PositionChanged;
        MainTextEditor.TextArea.TextEntered += TextArea_TextEntered;
        MainTextEditor.TextArea.TextEntering += TextArea_TextEntering;
        MainTextEditor.TextArea.PreviewKeyUp += TextArea_PreviewKeyUp;
        // Both mouse-up and mouse-down work out the mode again from where the click put the caret.
        MainTextEditor.TextArea.PreviewMouseLeftButtonUp += clickedInFormulaBar;
        MainTextEditor.TextArea.MouseDown += clickedInFormulaBar;

        MainTextEditor.TextArea.SelectionChanged += TextArea_SelectionChanged;
    }

    #endregion

    #region Private Methods
    void Caret_PositionChanged(object? sender, EventArgs e)
    {
        // At the very start of the formula, with no window open and the keyboard inside the
        // editor, function names are offered.
        if (MainTextEditor.TextArea.Caret.Offset == 0 &&
            _completionWindow == null &&
             MainTextEditor.IsKeyboardFocusWithin)
             {
                enterFunctionAutoComplete(false);
             }
        if (DataContext is IMainWindowVmServiceProvider serviceProvider)
            serviceProvider.OnCaretPositionChanged(MainTextEditor);
    }

    /// <summary>
    /// Selection changes work out the mode again, like clicks and left or right arrow keys.
    /// </summary>
    void TextArea_SelectionChanged(object? sender, EventArgs e) => updateAutoCompleteModeForNewPosition();

    void FormulaBar_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        // Registers `RequestMoveCaret` with the view model each time the DataContext changes, so
        // the view model can place the caret in this editor.
        if (DataContext is IMainWindowVmServiceProvider serviceProvider)
            serviceProvider.RequestMoveCaret_ReplaceHandler(RequestMoveCaret);
    }

    void RequestMoveCaret(object? sender, EventArgs e)
    {
        // `e` must be a `CaretMoveEventArgs`; any other type gives null here, and reading
        // `WhereToMoveTo` then throws.
        MainTextEditor.TextArea.Caret.Offset = ((e as CaretMoveEventArgs)!).WhereToMoveTo;
    }

    void RootDockPanel_IsEnabledChanged(object sender, DependencyPropertyChangedEventArgs e)
    {
        // Passes the panel's enabled state on to the view model.
        if (DataContext is IMainWindowVmServiceProvider serviceProvider)
            serviceProvider.SetRootDockPanelEnabled(RootDockPanel.IsEnabled);
    }

    void clickedInFormulaBar(object? sender, MouseButtonEventArgs e)
    {
        try
        {
            updateAutoCompleteModeForNewPosition();
        }
        catch (Exception exception)
        {
            // Exceptions are sent to telemetry and are not thrown out of the mouse handler.
            Telemetry.SubmitException(exception, this);
        }
    }

    void TextArea_PreviewKeyUp(object? sender, KeyEventArgs e)
    {
        try
        {
            // For Left and Right but not Up and Down because those only need to be dealt with when Return is pressed
            if (e.Key is Key.Left or Key.Right)
            {
                updateAutoCompleteModeForNewPosition();
            }

            // On Return key-up the editor gives up focus, unless that Return was used to insert a
            // completion; the flag is then cleared so the next Return behaves normally.
            if (e.Key is Key.Return or Key.Return)
            {
                if (!_insertionRequestCompletedOnEnter)
                    MainTextEditor.LoseFocus();

                _insertionRequestCompletedOnEnter = false;
            }
        }
        catch (Exception exception)
        {
            Telemetry.SubmitException(exception, this);
        }
    }

    void updateAutoCompleteModeForNewPosition()
    {
        // Closes the tooltip, classifies the caret position, and either enters `functionClicked`
        // mode or lets `ManageCompletionWindow` open the list that fits.
        closeFnToolTip();
        autoMode = GetModeFromPosition(MainTextEditor.TextArea, out var fnName);
        if (autoMode == EAutoCompleteMode.functionClicked)
        {
            enterFunctionClickedMode(fnName!); // always happens if fnName is not empty
            return;
        }

        ManageCompletionWindow(autoMode);
    }
    void ManageCompletionWindow(EAutoCompleteMode modeBasedOnPosition)
    {
        // Any open window is dropped and the mode is reset to `none` first; the cases below then
        // set the new mode. The default branch leaves it at `none`.
        leaveAutoCompleteMode(); // To avoid doing enter twice
        switch (modeBasedOnPosition)
        {
            default:
                return;
            case EAutoCompleteMode.arrayInput:
                enterArrayInputAutoComplete();
                return;
            case EAutoCompleteMode.function:
                enterFunctionAutoComplete(false);
                return;
            case EAutoCompleteMode.subscript:
                enterDimensionAutoComplete();
                return;
            case EAutoCompleteMode.variable:
                enterVariableAutoComplete();
                return;
            case EAutoCompleteMode.possibleFunction:
                // `possibleFunction` only records the mode. The function list opens once a letter
                // is typed, through `HandleTextEnteredForPossibleFunction`.
                autoMode = EAutoCompleteMode.possibleFunction;
                return;
            case EAutoCompleteMode.functionClicked:
                return;
        }
    }

    void enterFunctionClickedMode(string fnNameJustClicked)
    {
        // In this mode no list is open, and `TextArea_TextEntered` does nothing for typed text.
        leaveAutoCompleteMode(); // To avoid doing enter twice
        autoMode = EAutoCompleteMode.functionClicked;
        closeFnToolTip();
    }

    EAutoCompleteMode GetModeFromPosition(TextArea textArea, out string? fnNameJustClicked)
    {
        // The rules are checked in order: offset 0, then at or past the end, then the character
        // before the caret, then whether the caret is inside a variable or a string, then a
        // function name under the caret. Example: in `SUM([a])` with the caret at 5, the character
        // at 4 is `[`, so the result is `variable`; at offset 8 (the length) the result is
        // `possibleFunction`.
        fnNameJustClicked = string.Empty;
        if (textArea.Caret.Offset == 0) return EAutoCompleteMode.function;
        // This check comes before the character test, so a `[` typed at the very end gives
        // `possibleFunction`, not `variable`.
        if (textArea.Caret.Offset >= textArea.Document.TextLength)
            return EAutoCompleteMode.possibleFunction;

        var enteredChar = textArea.Document.GetCharAt(textArea.Caret.Offset - 1);
        if (enteredChar == '[')
            return EAutoCompleteMode.variable;

        if (enteredChar == '"')
            return EAutoCompleteMode.subscript;
        if (FormulaBarContext.isInVariable(textArea.Caret.Location, textArea) || FormulaBarContext.isInString(textArea.Caret.Location, textArea))
            return EAutoCompleteMode.none;
        fnNameJustClicked = FormulaBarContext.fnNameClicked(textArea);
        // A function name under the caret gives `functionClicked` and passes that name out; no
        // name gives `possibleFunction`.
        return string.IsNullOrEmpty(fnNameJustClicked) ? EAutoCompleteMode.possibleFunction : EAutoCompleteMode.functionClicked;
    }

    /// <summary>
    /// Function tooltip; `closeFnToolTip` closes it and sets this back to null.
    /// </summary>
    ToolTip? fnToolTip { get; set; }

    void TextArea_TextEntering(object sender, TextCompositionEventArgs e)
    {
        // Runs before the typed character is inserted. In `possibleFunction` mode, or in
        // `function` mode with no window, a letter or `[` may open a list first.
        if (autoMode == EAutoCompleteMode.possibleFunction
       || autoMode == EAutoCompleteMode.function && _completionWindow == null)
        {
            HandleTextEnteredForPossibleFunction(e);
        }
        // With a list open, characters that `shouldInsert` accepts insert the selected item ahead
        // of the typed character. For example, `(` in `function` mode or `+` in `possibleFunction`
        // mode.
        if (e.Text.Length > 0 && _completionWindow != null && shouldInsert(e.Text[0], autoMode))
        {
            // Whenever a non-letter is typed while the completion window is open,
            // insert the currently selected element.
            _completionWindow.CompletionList?.RequestInsertion(e);
            // After an insertion, function modes continue as `possibleFunction`, so later letters
            // can open the list again; all other modes fall back to `none`.
            autoMode = (autoMode == EAutoCompleteMode.function || autoMode == EAutoCompleteMode.possibleFunction)
                ? EAutoCompleteMode.possibleFunction
                : EAutoCompleteMode.none;
            // Do not set e.Handled=true.
            // We still want to insert the character that was typed.
        }
    }

    void MainTextEditor_GotFocus(object sender, RoutedEventArgs e)
    {
        try
        {
            if (DataContext is IMainWindowVmServiceProvider serviceProvider)
            {
                // Name lists are fetched again on each focus, so variables added elsewhere show up
                // in completion.
                serviceProvider.GetVariablesAndDimensions_ListForAutoCompletion(
                    out _variableNames, out _dimensionNames);

                // Might have clicked in the Formula line.
                // In which case, deal with it.
                var fnName = "";
                autoMode = GetModeFromPosition(MainTextEditor.TextArea, out fnName);
            }
        }
        catch (Exception ex)
        {
            Telemetry.SubmitException(ex, this);
        }
    }     

    void MainTextEditor_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        if (DataContext is IMainWindowVmServiceProvider serviceProvider)
        {
            try
            {
                // `MoveCaretToEnd` is a one-shot request: the caret is moved and the flag is
                // cleared.
                if (serviceProvider.MoveCaretToEnd)
                {
                    moveCaretToEnd(MainTextEditor.TextArea);
                    serviceProvider.MoveCaretToEnd = false;
                }
                // Editing begins only when the view model's command allows it; the mode is then
                // worked out from the caret, which may just have moved.
                if (serviceProvider.BeginEditEquationCommand.CanExecute(null))
                {
                    serviceProvider.BeginEditEquationCommand.Execute(null);
                    var fnName = "";
                    autoMode = GetModeFromPosition(MainTextEditor.TextArea, out fnName);
                }
            }
            catch (Exception ex)
            {
                Telemetry.SubmitException(ex, this);
            }
        }
    }

    /// <summary>
    /// A non-empty document puts the caret at TextLength; for example, with 5 characters it
    /// goes to offset 5. An empty document gives offset 0.
    /// </summary>
    static void moveCaretToEnd(TextArea textArea)
    {
        var docLength = textArea.Document.TextLength;
        if (docLength > 0)
        {
            textArea.Caret.Offset = docLength;
        }
        else
        {
            textArea.Caret.Offset = 0;
        }
    }

    void MainTextEditor_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        // Focus moving within the panel, or to nothing, is not treated as leaving the editor.
        if (RootDockPanel.IsKeyboardFocusWithin) return;
        if (e.NewFocus == null) return;
        if (DataContext is IMainWindowVmServiceProvider serviceProvider)
        {
            // Focus moving into the completion window keeps the edit open.
            if (e.NewFocus is CompletionWindowUpgraded) return; // We've scheduled a keypress.
            // A click on an item of the completion list inserts it, and the equation is not
            // accepted.
            if (insertedText(e))
                return;

            checkClickedOnKanBan(e, serviceProvider);
        }
    }

    void checkClickedOnKanBan(KeyboardFocusChangedEventArgs e,
            IMainWindowVmServiceProvider serviceProvider)
    {
        // The equation is accepted unless the kanban view model reports that it handled the click.
        if (!HandleKanBanClicked(e))
        {
            // This will make the formula element accept the equation. 
            serviceProvider.AcceptEquationCommand.Execute(null);
        }
    }

    bool HandleKanBanClicked(KeyboardFocusChangedEventArgs e)
    {
        // Passes the caret offset and mode to the kanban view model and returns its answer.
        // Returns false when the new focus is not a `KanBanControl` or its DataContext lacks the
        // interface.
        if (e.NewFocus is KanBanControl kanBanControl)
        {
            // This ensures that the vertical Formula Text Box is not collapsed on tab if we click on a kanban row
            if (kanBanControl.DataContext is IKanBanVmServiceProvider serviceProvider){
                return serviceProvider.HandleClickOnKanBan(MainTextEditor.CaretOffset, autoMode);
            }
        }
        return false;
    }

    bool insertedText(KeyboardFocusChangedEventArgs e)
    {
        // Focus on a `ListBoxItem` while a window with a list is open means the user clicked an
        // item in it.
        if (e.NewFocus is ListBoxItem && _completionWindow is { CompletionList: not null })
        {
            // Because the completion window is made topmost, the focus is now part of that window.
            // Return focus to the text editor.
            _completionWindow.CompletionList.RequestInsertion(e);
            // Dropped here without calling Close; a later `makeCodeCompletion` therefore does not
            // detach or close this window.
            _completionWindow = null; // It's closed now.
            return true;
        }

        return false;
    }

    void UserControl_PreviewKeyDown(object sender, KeyEventArgs e)
    {
            // A disabled panel ignores all keys here.
            if (!RootDockPanel.IsEnabled) return;
        if (e.Key == Key.Escape)
        {
            if (_completionWindow != null)
            {
                // Stop autocomplete window from escaping the focus.
                return;
            }

            this.LoseFocus();
        }

        // Return with an item selected in the list is left to the completion window. Otherwise the
        // equation is accepted, and the event is marked handled only when the accept command could
        // run.
        if (e.Key is Key.Return or Key.Return)
        {
            // accept completion window suggestions (e.g. functions ..) without closing editor win
            if (_completionWindow is { CompletionList.CompletionData: not null, CompletionList.SelectedItem: not null })
                return;
            if (DataContext is IMainWindowVmServiceProvider serviceProvider)
                if (serviceProvider.AcceptEquationCommand.CanExecute(null))
                {
                    serviceProvider.AcceptEquationCommand.Execute(null);

                    // When the view model is no longer editing, focus moves to the grid views so
                    // arrow keys work there.
                    if (!serviceProvider.GetIsEditingEquation())
                        // set focus on to KanBan grid or focus view so arrow keys and col resize work
                        focusOnKanBanOrFocus();
                    // Mark this event as processed so CompletionListItemBasedCompletionData "processed" doesn't get triggered
                    e.Handled = true;
                }
        }
    }

    void focusOnKanBanOrFocus()
    {
        // While `Focusable` is false, Focus calls below can move focus away from this control.
        Focusable = false; // cycle focus _away_ from the editor window (before: set to user form & wouldn't allow grid focus)
        var mainWindowControl = this.TryFindVisualParent<MainWindowControl>();
        if (mainWindowControl != null)
        {
            FocusView? focusView = mainWindowControl.TryFindVisualChild<FocusView>(true) as FocusView;
            KanBanControl? kanBanControl = mainWindowControl.TryFindVisualChild<KanBanControl>(true) as KanBanControl;
            // If both views are visible, both get Focus in turn, and the kanban control, focused
            // last, ends up with it.
            if (focusView != null && focusView.Visibility == Visibility.Visible)
            {
                focusView.Focus(); // this ensures a single element in FocusView is in focus, e.g. shows the arrow keys can move
            }

            if (kanBanControl != null && kanBanControl.Visibility == Visibility.Visible)
            {
                kanBanControl.Focus(); // this ensures a single element in kanban is in focus, e.g. shows the arrow keys can move
            }
        }

        Focusable = true;  // allow focus on main window control
        // Focusable after Focus or else we can get an infinite loop between kanban columns and this window
    }

    EAutoCompleteMode autoMode
    {
        get => _autoMode;
        // Every mode change closes the function tooltip.
        set
        {
            _autoMode = value;
            closeFnToolTip();
        }
    }

    void closeFnToolTip()
    {
        // It gets opened through a Timer, so it's not a child of us
        if (fnToolTip != null)
        {
            fnToolTip.IsOpen = false;
            fnToolTip = null;
        }
    }

    /// <summary>
    /// The highlighter is read from the embedded XSHD.
    /// This method can be cut and pasted for later use.
    /// </summary>
    public static IHighlightingDefinition LoadHighlightingDefinition(string resourceName)
    {
        // The resource name is App's namespace, a dot and `resourceName`. For example, namespace
        // `N` gives `N.OBXSyntaxHighlighting_EN.xshd`.
        var type = typeof(App);

        var resource =
            type.Namespace + '.' + resourceName;

        using var s = type.Assembly.GetManifestResourceStream(resource);
        using (XmlReader reader = new XmlTextReader(s))
        {
            // Registers nothing; the caller assigns the returned definition to an editor.
            return HighlightingLoader.Load(reader, HighlightingManager.Instance);
        }
    }

    void TextArea_TextEntered(object sender, TextCompositionEventArgs e)
    {
        // Runs after the character is inserted. With no window open and no function or array state
        // to keep, the mode drops to `none`, so the switch treats the character as starting
        // something new.
        if (_completionWindow == null &&
            autoMode != EAutoCompleteMode.arrayInput &&
            autoMode != EAutoCompleteMode.possibleFunction &&
            autoMode != EAutoCompleteMode.function)
            autoMode = EAutoCompleteMode.none;
            
        // `=` as the first character of the formula opens the function list.
        if (e.Text == "=" && MainTextEditor.CaretOffset == 1)
        {
            enterFunctionAutoComplete(false);
            return;
        }

        switch (autoMode)
        {
            default:
                break;
            case EAutoCompleteMode.none:
                // In plain text, `[` opens variables, `"` opens dimensions, and `{` starts array
                // input; operators and commas expect a function next.
                if (e.Text == "[") enterVariableAutoComplete();
                if (e.Text == "\"" && _dimensionNames is { Count: > 0 }) enterDimensionAutoComplete();
                if (e.Text == "{") enterArrayInputAutoComplete();
                if (e.Text is "+" or "-" or "*" or "/") enterPossibleFunctionAutoComplete(false);
                if (e.Text == ",") enterPossibleFunctionAutoComplete(false);
                break;
            case EAutoCompleteMode.function:
                // A space, `(`, an operator or a comma ends the current function word and opens
                // the function list again for whatever follows.
                if (e.Text == " ")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                if (e.Text == "(")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                // `[` inside a function call switches to the variable list.
                if (e.Text == "[")
                {
                    leaveAutoCompleteMode();
                    enterVariableAutoComplete();
                }
                if (e.Text is "+" or "-" or "*" or "/")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                if (e.Text == ",")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                break;
            case EAutoCompleteMode.variable:
                // A nested `[` reopens the variable list, and `]` ends variable mode.
                if (e.Text == "[") enterVariableAutoComplete();
                if (e.Text == "]") leaveAutoCompleteMode();
                break;
            case EAutoCompleteMode.subscript:
                if (e.Text == "\"") leaveAutoCompleteMode();
                break;
            case EAutoCompleteMode.arrayInput:
                if (e.Text == "}") leaveAutoCompleteMode();
                break;
            case EAutoCompleteMode.possibleFunction:
                if (e.Text == " ")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                if (e.Text == "(")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                if (e.Text is "+" or "-" or "*" or "/")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                if (e.Text == ",")
                {
                    leaveAutoCompleteMode();
                    enterPossibleFunctionAutoComplete(false);
                }
                // After the checks above, a letter with no window open starts the function list
                // filtered by that letter.
                HandleTextEnteredForPossibleFunction(e);
                break;
            case EAutoCompleteMode.functionClicked:
                break;
        }
    }

    void HandleTextEnteredForPossibleFunction(TextCompositionEventArgs e)
    {
        // Needs at least one character in `e.Text`; an empty string would throw here.
        if (char.IsLetter(e.Text[0]) && _completionWindow == null)
            enterPossibleFunctionAutoComplete(true);            
            
        if ( e.Text[0] == '[' && _completionWindow == null)
            enterVariableAutoComplete();
    }

    void enterArrayInputAutoComplete()
    {
        // Array input has no list; in this mode `shouldInsert` returns true for every character.
        _completionWindow = null;
        autoMode = EAutoCompleteMode.arrayInput;
    }

    void enterVariableAutoComplete()
    {
        autoMode = EAutoCompleteMode.variable;
        makeCodeCompletion(_variableNames);
    }

    void enterDimensionAutoComplete()
    {
        autoMode = EAutoCompleteMode.subscript;
        makeCodeCompletion(_dimensionNames);
    }

    void enterFunctionAutoComplete(bool includeLastKeyPress)
    {
        autoMode = EAutoCompleteMode.function;
        startFunctionAutoComplete(includeLastKeyPress);
    }

    void enterPossibleFunctionAutoComplete(bool includeLastKeyPress)
    {
        autoMode = EAutoCompleteMode.possibleFunction;
        startFunctionAutoComplete(includeLastKeyPress);
    }

    void startFunctionAutoComplete(bool includeLastKeyPress)
    {
        // AvalonEdit starts the window at the caret offset. When a letter has just been inserted,
        // moving the start back one includes it in the filter. For example, `S` typed at offset 3
        // leaves the caret at 4, so StartOffset goes from 4 to 3.
        makeCodeCompletion(AutoCompleteLists.FunctionList.Values);
        if (includeLastKeyPress && _completionWindow.StartOffset > 0)
            _completionWindow.StartOffset -= 1; // needed to add the letter to the pattern recognition
    }

    static bool shouldInsert(char pressed, EAutoCompleteMode mode)
    {
        // Decides which typed characters insert the selected item. `variable` never does (only
        // Return inserts), `arrayInput` always does, and `possibleFunction` inserts on any
        // non-letter. `functionClicked` throws.
        return mode switch
        {
            EAutoCompleteMode.none => false,
            EAutoCompleteMode.function => pressed == '(',
            EAutoCompleteMode.variable => false, // only insert on pressing enter
            EAutoCompleteMode.subscript => pressed == '"',
            EAutoCompleteMode.arrayInput => true,
            EAutoCompleteMode.possibleFunction => !char.IsLetter(pressed),
            _ => throw new InvalidOperationException("Unknown autocomplete mode")
        };
    }

    void makeCodeCompletion(IEnumerable<ICompletionData>? autoCompleteItems)
    {
        // The old window's handlers are removed before it closes, so its Closed event and
        // insertions no longer reach this control.
        if (_completionWindow != null)
        {
            if (_completionWindow.CompletionList != null)
                _completionWindow.CompletionList.InsertionRequested -= CompletionList_InsertionRequested;
            _completionWindow.Closed -= CompletionWindow_Closed;
            _completionWindow.Close();
        }
        _completionWindow = new CompletionWindowUpgraded(MainTextEditor.TextArea)
        {
            Visibility = Visibility.Visible,
            SizeToContent = SizeToContent.Width
        };

        // add items to what's there already
        if (autoCompleteItems != null)
            _completionWindow.CompletionList?.CompletionData?.AddRange(autoCompleteItems);

        try
        {
            _completionWindow.Show();
        }
        catch (Exception e)
        {
            // A failure to show is reported to telemetry, and the window is still kept and wired
            // up below.
            Telemetry.SubmitIssue($"Couldn't display the completion window because {e.Message}", null);
            Telemetry.SubmitException(e, null);
        }


        if (_completionWindow != null)
        {
            if (_completionWindow.CompletionList != null)
                _completionWindow.CompletionList.InsertionRequested += CompletionList_InsertionRequested;
            _completionWindow.Closed += CompletionWindow_Closed;
        }
    }

    void CompletionList_InsertionRequested(object? sender, EventArgs e)
    {
        // Callback when the completion list asks us to insert a completion item.
        // Track however it came in via e.
        if (autoMode == EAutoCompleteMode.function ||
            autoMode == EAutoCompleteMode.possibleFunction)
        {
            if (e is KeyEventArgs { Key: Key.Tab })
            {
                MainTextEditor.TextArea.PerformTextInput("(");
                return;
            }

            if (e is KeyEventArgs { Key: Key.Return or Key.Return })
            {
                MainTextEditor.TextArea.PerformTextInput("(");
                // Return also sets the flag, so its key-up does not take focus away.
                _insertionRequestCompletedOnEnter = true;
                return;
            }

            if (e is MouseButtonEventArgs)
            {
                MainTextEditor.TextArea.PerformTextInput("(");
            }
        }
        else
        {
            if (autoMode == EAutoCompleteMode.variable)
            {
                // Keyup listener set, which will take over from here.
                if (e is KeyEventArgs { Key: Key.Return or Key.Return } _)
                {
                    _insertionRequestCompletedOnEnter = true;
                }
            }
        }
    }

    /// <summary>
    /// Keeps the field from pointing at a closed window; `makeCodeCompletion`,
    /// `leaveAutoCompleteMode` and `TextEntering` check it for null.
    /// </summary>
    void CompletionWindow_Closed(object? sender, EventArgs e) => _completionWindow = null;

    void leaveAutoCompleteMode()
    {
        if (_completionWindow != null)
        {
            // The window is hidden, not closed, and the reference is dropped; its Closed handler
            // stays attached.
            _completionWindow.Visibility = Visibility.Collapsed;
        }

        _completionWindow = null;
        autoMode = EAutoCompleteMode.none;
        closeFnToolTip();
    }

    void UnregisterEvents()
    {
        // Removes the editor handlers added in the constructor, except `Caret.PositionChanged`.
        // Exceptions are ignored, so teardown from Unloaded or `Dispose` never throws.
        try
        {
            MainTextEditor.TextArea.TextEntered -= TextArea_TextEntered;
            MainTextEditor.TextArea.TextEntering -= TextArea_TextEntering;
            MainTextEditor.TextArea.PreviewKeyUp -= TextArea_PreviewKeyUp;
            MainTextEditor.TextArea.PreviewMouseLeftButtonUp -= clickedInFormulaBar;
            MainTextEditor.TextArea.MouseDown -= clickedInFormulaBar;
            MainTextEditor.TextArea.SelectionChanged -= TextArea_SelectionChanged;
        }
        catch (Exception)
        {
            //Ignore
        }
    }

    void FormulaBar_OnUnloaded(object sender, RoutedEventArgs e) => UnregisterEvents();

    #endregion

    #region Implements IDisposable
    public void Dispose()
    {
        UnregisterEvents();
    }
#endregion
    }


/// <summary>
/// A list of completion data items for functions.
/// </summary>
public static class AutoCompleteLists
{
    /// <summary>
    /// As a ThreadStatic static, each thread builds and keeps its own dictionary the first time it
    /// reads `FunctionList`.
    /// </summary>
    [ThreadStatic]
    static IDictionary<string, ICompletionData>? _functionList;
    public static IDictionary<string, ICompletionData> FunctionList
    {
        get
        {
            if (_functionList == null)
                    populateFunctionList();
            // Never null after `populateFunctionList` has run.
            return _functionList;
        }
    }

    static void populateFunctionList()
    {
        // Keys are function names; `Dictionary.Add` throws `ArgumentException` if a name appears
        // twice.
        _functionList = new Dictionary<string, ICompletionData>();
        foreach (var fnDetails in Functions.FunctionsInfo.FunctionDetailsForAutoComplete())
        {
            _functionList.Add(fnDetails.Name,
                new FunctionCompletionData(fnDetails.Name, fnDetails.SyntaxHelp));
        }
    }
}
}
