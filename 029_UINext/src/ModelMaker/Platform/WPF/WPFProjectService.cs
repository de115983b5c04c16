using System;
using System.Threading.Tasks;
using FenbeRo;

namespace ModelMaker.Platform.WPF {
    /// <summary>
    /// Makes and loads models for the WPF windows: loading goes through OBZLoadSave (.obz/.obc
    /// compressed or password-protected, .obx/.obm plain JSON), and the component suggestion index
    /// is the one ComponentMenuHandler keeps for the component library.
    /// </summary>
    public class WPFProjectService : IProjectService {
        public IProject CreateProject() {
            return CurrentProject = new Models.Project(NodeFactory.Instance);
        }

        /// <summary>
        /// fullProject false reads only what a component preview needs; autoSaveEnabled turns on
        /// the recovery backup of the loaded model. Null when the file cannot be read.
        /// </summary>
        public IProject LoadProject(string filePath, bool fullProject, bool autoSaveEnabled) {
            return OBZLoadSave.LoadFromJson(filePath, fullProject, autoSaveEnabled);
        }

        public async Task<IProject> LoadProjectAsync(string filePath, bool fullProject) {
            return await OBZLoadSave.LoadAsync(filePath, fullProject);
        }

        public IComponentIndex SuggestionIndexFile => ComponentMenuHandler.ComponentIndex;

        public IProject CurrentProject { get; set; }
    }
}
