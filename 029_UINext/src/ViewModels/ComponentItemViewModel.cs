/*
 * Builds a view-model tree that mirrors a component library folder on disk. Setting Path runs
 * Refresh. For a directory, Refresh adds a child for each subdirectory (except FLAGS) and each
 * .obc file, and each child's constructor refreshes in turn, so the whole subtree is built at
 * once. For a file, Refresh tries to load the project and copies any non-blank description.
 * CreateFromLibrary caches one root in a static field and builds it between UndoManager push and
 * pop calls.
 */
using GalaSoft.MvvmLight;
using ModelMaker;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using FenbeRo;
using UINext.Compatibility;

namespace UINext.ViewModels
{
  public class ComponentItemViewModel : ViewModelBase
  {
    #region Properties

    private string path;
    public string Path
    {
      get { return path; }
      set
      {
        // Refresh runs only when the value changes. A null path never refreshes, because the field
        // already starts null.
        if (Set<string>("Path", ref path, value))
          {
            Refresh();  
          }
      }
    }

    private string name;
    public string DisplayName
    {
      get { return name; }
      set
      {
        Set<string>("DisplayName", ref name, value);
      }
    }

    public bool IsDirectory { get; set; }

    public ObservableCollection<ComponentItemViewModel> Children { get; private set; }

    private string description = "";

    public string Description
    {
      get { return description; }
      set
      {
        Set<string>("Description", ref description, value);
      }
    }
    #endregion

    #region Constructors
    public ComponentItemViewModel(string path, bool isDirectory = false)
    {
      // Children must exist before Path is set on the last line, because the Path setter's Refresh
      // clears and fills Children.
      Children = new ObservableCollection<ComponentItemViewModel>();
      // For example, "C:\lib\Pump.obc" gives "Pump".
      DisplayName = System.IO.Path.GetFileNameWithoutExtension(path);
      IsDirectory = isDirectory;
      Path = path;
    }
    #endregion
    
    #region Overrides

    public override string ToString()
    {
      if (IsDirectory)
        return "LibraryDirectory '" + DisplayName + "'";
      else 
        return "Component '" + DisplayName + "'";
    }
    #endregion

    #region Static Constructors
    private static ComponentItemViewModel library;
    /// <summary>
    /// Unless forceRefresh is true, a cached root is returned as is, even for a different
    /// libraryPath.
    /// </summary>
    public static ComponentItemViewModel CreateFromLibrary(string libraryPath, bool forceRefresh)
    {
      if (!forceRefresh && library != null)
      {
        return library;
      }

      // The finally block pops the state even if building the tree throws.
      try
      {
        UndoManager.Instance.PushActiveState(false);
        library = new ComponentItemViewModel(libraryPath, true);
        library.DisplayName = "Library";
        return library;
      }
      finally
      {
        UndoManager.Instance.PopActiveState();
      }
    }
    #endregion
    #region Implementation

    private void Refresh()
    {
      Children.Clear();
      if (Directory.Exists(Path))
      {
        foreach (var dir in Directory.EnumerateDirectories(Path))
        {
          // The comparison ignores letter case.
          if (System.IO.Path.GetFileName(dir).ToUpper() == "FLAGS")
            continue;
          var child = new ComponentItemViewModel(dir, true);
          Children.Add(child);
        }

        // Only this directory's own .obc files are listed here, and deeper levels come from the
        // children's constructors.
        foreach (var file in Directory.EnumerateFiles(Path, "*.obc"))
        {
          var child = new ComponentItemViewModel(file, false);
          Children.Add(child);
        }
      }
      else if (File.Exists(Path))
      {
        var project = TryLoadProject(Path, false);
        if (project != null && !String.IsNullOrWhiteSpace(project.Description))
        {
          Description = project.Description;
        }
      }
    }

    /// <summary>
    /// Any load exception becomes null, so one unreadable file does not stop the tree from being
    /// built.
    /// </summary>
    private static IProject TryLoadProject(string pFileName, bool fullProject)
    {
      try
      {
        return ProjectReportHandler.Instance.ProjectService.LoadProject(pFileName, fullProject);
      }
      catch (Exception)
      {
        return null;
      }
    }
    #endregion
  }
}
