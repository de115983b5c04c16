using System;
using System.Threading.Tasks;
using FenbeRo;

namespace MelviLio.Platform.WPF {
    /// <summary>
    /// Stub: only CreateProject returns without throwing, and it gives null. Every load path and
    /// both properties throw NotImplementedException, so callers must not reach them.
    /// </summary>
    public class WPFProjectService : MelviLio.IProjectService {
        public IProject CreateProject() {
            return null;
        }

        public IProject LoadProject(string filePath, bool fullProject, bool autoSaveEnabled) {
            throw new NotImplementedException("WPFProjectService is not currently working.");
        }

        public Task<IProject> LoadProjectAsync(string filePath, bool fullProject) {
            throw new NotImplementedException("WPFProjectService is not currently working.");
        }

        public IComponentIndex SuggestionIndexFile { get { throw (new NotImplementedException()); } }

        public IProject CurrentProject { get { throw new NotImplementedException(); } set { throw new NotImplementedException(); } }
    }
}
