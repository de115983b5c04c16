using System.Threading.Tasks;
using FenbeRo;

namespace ModelMaker.Platform.WPF
{
	/// <summary>
	/// Making, loading and holding the current model for the window.
	/// </summary>
	public interface IProjectService
	{
		IProject CreateProject();
		IProject LoadProject(string filePath, bool fullProject, bool autoSaveEnabled = false);
		Task<IProject> LoadProjectAsync(string filePath, bool fullProject);
		IComponentIndex SuggestionIndexFile { get; }
		IProject CurrentProject { get; set; }
	}

	/// <summary>The project service the program registers: 029's WPFProjectService does the work.</summary>
	public class ProjectService : WPFProjectService
	{
	}
}
