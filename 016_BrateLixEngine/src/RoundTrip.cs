using System.Collections.Generic;
using FenbeRo;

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
                HeadlessHost.EnsureInitialized();
                warnings = new List<string>();
                string format;
                var project = ProjectLoader.LoadCore(markupPath, warnings, out format);
                HeadlessValidator.Validate(project, warnings);
                return project;
            }
        }
    }
}
