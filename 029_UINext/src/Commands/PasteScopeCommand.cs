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
            OpenAsModelFile(mainScreen, pasted, "Pasted scope ");
        }

        /// <summary>
        /// Saves the built model as a model file and opens it through the usual load, which restores
        /// links, flags and the time settings as for any file. False where it could not be opened.
        /// </summary>
        internal static bool OpenAsModelFile(MainScreen mainScreen, IProject model, string filePrefix)
        {
            var modelFile = Path.Combine(Path.GetTempPath(), filePrefix + Guid.NewGuid().ToString("N").Substring(0, 8) + ".obz");
            OBZLoadSave.Save(model, modelFile, null);
            return mainScreen?.LoadFile(modelFile) == true;
        }

        /// <summary>
        /// A method of BrateLix.Engine's RoundTrip, found by name (016 references this assembly).
        /// </summary>
        internal static MethodInfo EngineMethod(string name, Type[] parameters, string job)
        {
            return Type.GetType(BuilderTypeName)?.GetMethod(name, parameters)
                ?? throw new InvalidOperationException(job + " needs BrateLix.Engine.dll beside ModelMaker.dll.");
        }

        /// <summary>
        /// The model that a scope's text describes, built by BrateLix.Engine (016).
        /// </summary>
        public static IProject FromText(string scope)
        {
            var load = EngineMethod("LoadProject", new[] { typeof(string) }, "pasting a scope");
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
