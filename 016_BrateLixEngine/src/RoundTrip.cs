using System.Collections.Generic;
using System.Linq;
using BrateLix.Core.Tools;
using FenbeRo;
using ModelMaker;

namespace BrateLix.Engine
{
    public static class RoundTrip
    {
        /// <summary>Load and validate the project behind a model file, discarding any warnings.</summary>
        public static IProject LoadProject(string markupPath) { List<string> warnings; return LoadProject(markupPath, out warnings); }
        /// <summary>
        /// The returned warnings also include validation warnings, which are added after the load
        /// warnings.
        /// </summary>
        public static IProject LoadProject(string markupPath, out List<string> warnings)
        {
            ProjectLoader.EnsureFileExists(markupPath);
            lock (HeadlessHost.EngineLock)
            {
                // The desktop program (Paste Scope, the live session's new_model) builds through
                // here: its alert settings are as they were once the build is done.
                bool suppressAlerts = UIGlobals.SuppressAlerts, suppressAutoFix = UIGlobals.SuppressAutoFix;
                try
                {
                    HeadlessHost.EnsureInitialized();
                    warnings = new List<string>();
                    string format;
                    var project = ProjectLoader.LoadCore(markupPath, warnings, out format);
                    HeadlessValidator.Validate(project, warnings);
                    return project;
                }
                finally
                {
                    UIGlobals.SuppressAlerts = suppressAlerts;
                    UIGlobals.SuppressAutoFix = suppressAutoFix;
                }
            }
        }

        /// <summary>
        /// Merges OBX text into an open project as edit_model merges its changes (the running program's
        /// update_model). Returns the warnings; the merge is not tried when the text has an error ("error: ").
        /// </summary>
        public static List<string> Merge(IProject project, string markup)
        {
            var warnings = new List<string>();
            ObxDocument doc = ObxMarkup.ParseText(markup, "utf-8", warnings);
            if (warnings.Any(LoadWarnings.IsError)) return warnings;
            ModelBuilder.Merge(project, doc, warnings);
            project.RefreshLinks();
            return warnings;
        }
    }
}
