using FenbeRo;
using Microsoft.VisualBasic;
using ModelMaker;
using System;
using System.IO;
using System.Reflection;
using Clipboard = System.Windows.Forms.Clipboard;
using ICommand = System.Windows.Input.ICommand;

namespace Commands
{
    /// <summary>
    /// Pastes a scope: the tagged text that CopyFormulasCommand copies (&lt;d&gt;, &lt;s&gt;,
    /// &lt;f&gt;, &lt;i&gt;, &lt;r&gt;) becomes the open model, replacing the one there. The text
    /// is turned into a model by BrateLix.Engine's builder (RoundTrip.LoadProject), which references
    /// this assembly and so is found by name when the command runs; the model it builds is then
    /// opened like a model file (MainScreen.LoadFile).
    /// </summary>
    public class PasteScopeCommand : ICommand
    {
        private const string BuilderTypeName = "BrateLix.Engine.RoundTrip, BrateLix.Engine";

        public event EventHandler CanExecuteChanged { add { } remove { } }

        public bool CanExecute(object parameter) => true;

        public void Execute(object parameter)
        {
            if (!Clipboard.ContainsText())
            {
                Messaging.ShowAlert("The clipboard holds no scope. Copy one first (Copy formulas).");
                return;
            }
            var mainScreen = MainScreen.Instance;
            if (mainScreen?.Project?.Dirty == true
                && Messaging.ShowAlertAllowAlwaysNever(UserMessageType.CloseExistingModelBeforePasteScope, "", mainScreen.Project) != MsgBoxResult.Yes)
            {
                return;
            }
            IProject pasted;
            try
            {
                pasted = FromText(Clipboard.GetText());
            }
            catch (Exception e)
            {
                Messaging.ShowAlert("The scope could not be read: " + e.Message);
                return;
            }
            // The built model is saved as a model file and opened through the usual load, which
            // restores links, flags and the time settings as for any file.
            var modelFile = Path.Combine(Path.GetTempPath(), "Pasted scope " + Guid.NewGuid().ToString("N").Substring(0, 8) + ".obz");
            OBZLoadSave.Save(pasted, modelFile, null);
            mainScreen?.LoadFile(modelFile);
        }

        /// <summary>
        /// The model that a scope's text describes, built by BrateLix.Engine (016).
        /// </summary>
        public static IProject FromText(string scope)
        {
            var load = Type.GetType(BuilderTypeName)?.GetMethod("LoadProject", new[] { typeof(string) });
            if (load == null)
                throw new InvalidOperationException("pasting a scope needs BrateLix.Engine.dll beside ModelMaker.dll.");
            var textFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(textFile, scope);
            try
            {
                return (IProject)load.Invoke(null, new object[] { textFile });
            }
            catch (TargetInvocationException e)
            {
                throw e.InnerException ?? e;
            }
            finally
            {
                File.Delete(textFile);
            }
        }
    }
}
