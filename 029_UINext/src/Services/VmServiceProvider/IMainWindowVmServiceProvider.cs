using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using GalaSoft.MvvmLight.CommandWpf;
using ICSharpCode.AvalonEdit;
using UINext.ViewModels;
using GalaSoft.MvvmLight;
using ICSharpCode.AvalonEdit.CodeCompletion;
using UINext.Views;

namespace UINext.Services.VmServiceProvider
{
    /// <summary>
    /// Methods exposed to other viewmodels without having to know about
    /// MainWindowViewModel.
    /// </summary>
    public interface IMainWindowVmServiceProvider
    {
        void TurnOffRecoveryBackup();

        void MakeProjectClean();

        void FindWhereClicked(string name);

        /// <summary>
        /// Moves the spreadsheet preview between an embedded panel and a separate window.
        /// </summary>
        void Set_SpreadsheetPreview_IsEmbedded(bool isEmbedded);
        SpreadsheetPreviewViewModel Get_SpreadsheetPreview();
        /// <summary>
        /// Replaces rather than adds, so only one handler reacts to caret move requests at a time.
        /// </summary>
        void RequestMoveCaret_ReplaceHandler(EventHandler handler);
        void SetRootDockPanelEnabled(bool value);

        /// <summary>
        /// Retrieves a list of names for variables and dimensions to be used on the autocompletion list
        /// </summary>
        /// <param name="variableNames"></param>
        /// <param name="dimensionNames"></param>
        void GetVariablesAndDimensions_ListForAutoCompletion(out IList<ICompletionData> variableNames, out IList<ICompletionData> dimensionNames);
        /// <summary>
        /// Method form of IsEditingEquation for callers that use methods rather than properties.
        /// </summary>
        bool GetIsEditingEquation();

        bool FormulaBarEnabled { get; set; }
        /// <summary>
        /// When true, the next caret placement goes to the end of the formula text.
        /// </summary>
        bool MoveCaretToEnd { get; set; }
        RelayCommand AcceptEquationCommand { get; set; }
        RelayCommand BeginEditEquationCommand { get; set; }
        bool IsEditingEquation { get; set; }
        /// <summary>
        /// whereToInsert is a character offset in the formula document.
        /// </summary>
        void InsertTextInFormulaDoc(string nameToInsert, int whereToInsert);
        void OnCaretPositionChanged(TextEditor mainTextEditor);
    }
}
