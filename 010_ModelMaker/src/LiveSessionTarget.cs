using System;
using System.Collections.Generic;
using System.Linq;
using Commands;
using FenbeRo;
using Microsoft.VisualBasic;

namespace ModelMaker
{
    /// <summary>
    /// The running program's side of the live session (bratelix's open_in_openbox): each call is done to the
    /// open model (MainScreen.Instance) on the program's UI thread. The OBX text is read by BrateLix.Engine, as
    /// Paste Scope reads a scope: new_model opens the model it builds the way Paste Scope does, update_model
    /// merges the text into the open model as edit_model merges its changes.
    /// </summary>
    public sealed class LiveSessionTarget : ILiveSessionTarget
    {
        private readonly AppContainer _container;

        /// <param name="container">The running program, on whose UI thread each call runs; null runs the calls
        /// on the caller's thread.</param>
        public LiveSessionTarget(AppContainer container = null)
        {
            _container = container;
        }

        private string onScreen(Func<MainScreen, string> job)
        {
            Func<string> call = () => MainScreen.Instance == null ? "There is no current model" : job(MainScreen.Instance);
            return _container == null ? call() : (string)_container.Invoke(call);
        }

        public string NewModel(string obxText)
        {
            return onScreen(screen =>
            {
                if (screen.Project.Dirty
                    && Messaging.ShowAlertAllowAlwaysNever(UserMessageType.CloseExistingModelBeforePasteScope, "", screen.Project) != MsgBoxResult.Yes)
                    return "Error: the open model has unsaved changes, and the user kept it";
                return PasteScopeCommand.OpenAsModelFile(screen, PasteScopeCommand.FromText(obxText), "Live session ")
                    ? "Model loaded: " + screen.Project.EquationNodes().Count() + " items"
                    : "Error: the model built from the text could not be opened";
            });
        }

        public string UpdateModel(string obxText)
        {
            var merge = PasteScopeCommand.EngineMethod("Merge", new[] { typeof(IProject), typeof(string) }, "merging a model");
            return onScreen(screen =>
            {
                var warnings = (List<string>)merge.Invoke(null, new object[] { screen.Project, obxText });
                var errors = warnings.Where(global::BrateLix.Core.Tools.LoadWarnings.IsError).ToList();
                return errors.Count > 0
                    ? "Error: " + string.Join("; ", errors)
                    : "Model updated: " + screen.Project.EquationNodes().Count() + " items" + (warnings.Count > 0 ? "; " + string.Join("; ", warnings) : "");
            });
        }

        /// <summary>Shows the model's focus tree in the main window.</summary>
        public string FocusTree()
        {
            return onScreen(screen =>
            {
                if (screen.WpfWindow == null)
                    return "There is no model window to focus";
                screen.ShowFocusTree();
                return "Focus tree shown";
            });
        }

        /// <summary>Calculates the model and shows its preview, as the Preview command does.</summary>
        public string PreviewModel()
        {
            return onScreen(screen =>
            {
                int critical = screen.CreatePreviewModel().Count(p => p.Severity == Severity.CriticalError);
                return critical == 0 ? "Preview rendered" : "Preview not rendered: " + critical + " critical problem(s)";
            });
        }

        /// <summary>The problems the last preview or validation found in the open model.</summary>
        public string CurrentIssues()
        {
            return onScreen(screen =>
            {
                var problems = screen.Project.ProblemsFound;
                if (problems == null || problems.Count == 0)
                    return "No issues";
                return problems.Count + (problems.Count == 1 ? " issue: " : " issues: ")
                    + string.Join("; ", problems.Select(p => string.IsNullOrEmpty(p.FriendlyWhere) ? p.Message : p.FriendlyWhere + ": " + p.Message));
            });
        }
    }
}
