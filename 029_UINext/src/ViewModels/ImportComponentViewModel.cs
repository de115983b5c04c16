using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows;
using ComponentSuggester;
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using ModelMaker.Undo;
using Trinet.Networking;
using UINext.Compatibility;
using UINext.ViewModels.FileSystem;

namespace UINext.ViewModels
{
  /// <summary>
  /// View model for the import dialog. It holds the folder tree, the list of files in the current
  /// directory (or suggestions for a phrase) and the preview of the selected file.
  /// </summary>
  public class ImportComponentViewModel : GalaSoft.MvvmLight.ViewModelBase
  {
    public RelayCommand ImportCommand { get; set; }
    public RelayCommand RefreshCommand { get; set; }
    public RelayCommand GoHomeCommand { get; set; }
    public RelayCommand GoUpCommand { get; set; }

    /// <summary>
    /// The SelectedFilePath setter raises CanExecuteChanged, so the Import button follows the
    /// selection.
    /// </summary>
    bool CanExecuteImport()
    {
      // Check that a import file has been selected.
      if (string.IsNullOrWhiteSpace(SelectedFilePath))
        return false;
      return true;
    }

    void Import()
    {
    }

    /// <summary>
    /// Refresh is offered only while the current directory exists on disk.
    /// </summary>
    bool CanExecuteRefresh()
    {
      if (string.IsNullOrWhiteSpace(CurrentDirectory))
        return false;

      return Directory.Exists(CurrentDirectory);
    }

    #region Properties

    /// <summary>
    /// This is a root collection of all root directories.
    /// </summary>
    public ObservableCollection<IDirectoryViewModel> RootDirectories { get; private set; }

    /// <summary>
    /// Contains a list of all files found in the current directory using the current filter.
    /// </summary>
    public ObservableCollection<FileViewModel> Files { get; }

    /// <summary>
    /// The index of the file which has been selected by the user in the right-hand panel where you select the component file
    /// </summary>
    public int SelectedFileIndex
    {
      get { return selectedFileIndex; }
      set
      {
        // The index is stored before the range check, so -1 or any other out-of-range value is
        // kept while the selected path is cleared.
        Set<int>("SelectedFileIndex", ref selectedFileIndex, value);
        if (value < 0 || value >= Files.Count)
        {
          SelectedFilePath = "";
        }
        else
        {
          // A null entry also clears the path.
          SelectedFilePath = Files[value]?.FullName ?? "";
        }
      }
    }

    /// <summary>
    /// The full path of the file selected in the right-hand panel where you select the component file
    /// </summary>
    public string SelectedFilePath
    {
      get { return selectedFilePath; }
      set
      {
        // Only a real change reloads the preview. Assigning the same path again does nothing.
        if (Set<string>("SelectedFilePath", ref selectedFilePath, value))
        {
          ImportCommand.RaiseCanExecuteChanged();
          UpdatePreviewData(SelectedFilePath);
        }
      }
    }

    /// <summary>
    /// If set to true, root directories is updated to show all "top-level" locations, that is the
    /// root directory entries for all drives and for the library location.
    /// If set to false, the tree view shows the virtual root directory, if one is known.
    /// </summary>
    public bool ShowAllLocations
    {
      get { return showAllLocations; }
      set
      {
        // The tree is rebuilt only when the flag actually changes.
        if (Set<bool>("ShowAllLocations", ref showAllLocations, value))
        {
          RootDirectories = findRootDirectories(showAllLocations, VirtualRootDirectory);
          RaisePropertyChanged("RootDirectories");
        }
      }
    }
    /// <summary>
    /// This is the virtual root directory location. If ShowAllLocations is false, setting this
    /// causes the tree view to show this location.
    /// </summary>
    public string VirtualRootDirectory
    {
      get { return virtualRootDirectory; }
      set
      {
        if (Set<string>("VirtualRootDirectory", ref virtualRootDirectory, value))
        {
          // While all locations are shown, a new virtual root is only stored. The tree, the
          // library and the file list stay as they are.
          if (!showAllLocations)
          {
            RootDirectories = findRootDirectories(showAllLocations, VirtualRootDirectory);
            RaisePropertyChanged("RootDirectories");
            ComponentLibrary = new ComponentLibrary(value, ".obc");
            // This navigates the tree to the new root directly. CurrentDirectory itself is not
            // changed here.
            NavigateToDirectory(value);
          }
        }
      }
    }
    /// <summary>
    /// Gets or sets the current directory that the user has selected using the tree view.
    /// The right-hand panel for selecting the component item should display all the contents
    /// of this directory.
    /// </summary>
    public string CurrentDirectory
    {
      get { return currentDirectory; }
      set
      {
        if (Set<string>("CurrentDirectory", ref currentDirectory, value))
        {
          // Navigation happens only on a change. Callers that must always navigate call
          // NavigateToDirectory themselves as well.
          NavigateToDirectory(value);
        }
      }
    }

    private FenbeRo.IComponentLibrary ComponentLibrary { get; set; }

    public string FileFilter
    {
      get { return fileFilter; }
      set
      {
        if (Set<string>("FileFilter", ref fileFilter, value))
        {
          // Reloads the list for CurrentDirectory with the new filter.
          Refresh();
        }
      }
    }

    public string SuggestionPhrase
    {
      get { return suggestionPhrase; }
      set
      {
        if (Set<string>("SuggestionPhrase", ref suggestionPhrase, value))
        {
          // A non-blank phrase switches the list from directory files to suggestions.
          Refresh();
        }
      }
    }
    public bool ExactPhraseOnly
    {
      get { return exactPhraseOnly; }
      set
      {
        if (Set<bool>("ExactPhraseOnly", ref exactPhraseOnly, value))
        {
          // This flag becomes MatchAllWords on the suggester.
          Refresh();
        }
      }
    }

    public string Description
    {
      get { return description; }
      set
      {
        Set<string>("Description", ref description, value);
      }
    }
    public object PreviewData
    {
      get { return previewData; }
      set { Set<object>("PreviewData", ref previewData, value); }
    }
    #endregion

    #region Fields
    string virtualRootDirectory = "";
    string currentDirectory = "";
    string fileFilter = "";
    int selectedFileIndex;
    string selectedFilePath;
    bool showAllLocations;
    string suggestionPhrase = "";
    bool exactPhraseOnly;
    string description = "";
    int pendingPreviewLoads;
    UndoManager previewRestoreUndoManager;
    /// <summary>
    /// The same placeholder is shown for .obr files and after a failed load.
    /// </summary>
    object previewData = new DummyViewModel();
    #endregion

    #region Constructors

    public ImportComponentViewModel()
    {
        RootDirectories = new ObservableCollection<IDirectoryViewModel>();
        Files = new ObservableCollection<FileViewModel>();

        // Commands are created before any property setter runs. The SelectedFilePath setter calls
        // ImportCommand and would throw on a null command.
        ImportCommand = new RelayCommand(Import, CanExecuteImport);
        RefreshCommand = new RelayCommand(Refresh, CanExecuteRefresh);
        GoHomeCommand = new RelayCommand(GoHomeCmd);
        GoUpCommand = new RelayCommand(GoUpCmd);

        // The field starts false, so this counts as a change and builds the drive roots. It throws
        // CalmetoReportException if no drives are found.
        ShowAllLocations = true;
    }
    #endregion

    #region Event Handlers
    void GoHomeCmd()
    {
      var homePath = ModelMakerOptions.LibraryLocation;
      // If the path changed, the setter has already navigated and this navigates again. An
      // unchanged path is still re-navigated here.
      CurrentDirectory = homePath;
      NavigateToDirectory(homePath);
    }

    void GoUpCmd()
    {
      string pathUp;
      // GetParent throws on an empty or invalid path. At a drive root such as "C:\" it returns
      // null, and .FullName then throws. Either way the current directory stays unchanged.
      try
      {
        pathUp = Directory.GetParent(CurrentDirectory).FullName;
      }
      catch (Exception)
      {
        return;
      }
      CurrentDirectory = pathUp;
      NavigateToDirectory(pathUp);
    }

    /// <summary>
    /// Update the path being viewed when the user has updated the current item in the tree view
    /// </summary>
    internal void OnSelectedTreeViewItemChanged(object sender, object newValue)
    {
      // Only directory nodes change the directory. Any other value, including null, is ignored.
      var vm = newValue as IDirectoryViewModel;
      if (vm != null)
      {
        CurrentDirectory = vm.FullName;
      }
    }
    #endregion

    #region BackgroundControls

    /// <summary>Enumerates the files match the specified files.</summary>
    /// <param name="path">The path.</param>
    /// <param name="filesFilter">The files filter.</param>
    /// <param name="searchOption">The search option.</param>
    /// <returns>Files that match the file search criteria.</returns>
    /// <remarks>Optimized for searching large directories.</remarks>
    private static IEnumerable<string> EnumerateFilesFilter(
      string path,
      string filesFilter,
      SearchOption searchOption = SearchOption.TopDirectoryOnly)
    {
      if (!Directory.Exists(path))
        return Enumerable.Empty<string>();

      // Example: ".obc;.obr" gives the patterns "*.obc" and "*.obr". An empty filter gives the
      // single pattern "*", which lists every file. A file matching two entries is listed twice.
      // The enumeration is lazy, so I/O errors surface in the caller's loop.
      return filesFilter.Split(new[] { ',', ';', '|' })
        .SelectMany(a => Directory.EnumerateFiles(path, "*" + a, searchOption));
    }

    private static ObservableCollection<IDirectoryViewModel> findRootDirectories(bool showAllLocations, string virtualRootDir)
    {
      var newRoots = new ObservableCollection<IDirectoryViewModel>();
      // With a usable virtual root, the tree holds just that one refreshed node. A blank or
      // missing virtual root falls through to the drive list.
      if (showAllLocations == false)
      {
        // If we don't want to show all locations, we only
        // need to add the library directory.
        if (string.IsNullOrWhiteSpace(virtualRootDir))
        {
          Telemetry.SubmitIssue("Trying to update the root directories, but no virtual root dir specified");
        }
        else
        {
          Telemetry.LogUserAction("Updating the root directories. Virtual root is: " + virtualRootDir);
          var virtualRootInfo = new DirectoryInfo(virtualRootDir);
          if (virtualRootInfo.Exists)
          {
            var vm = new DirectoryViewModel(virtualRootInfo);
            vm.IsVirtualRoot = true;
            vm.Refresh();
            newRoots.Add(vm);
            return newRoots;
          }
        }
      }

      // Having no drives is treated as fatal and throws out of the constructor or setter that
      // asked for the roots.
      var drives = DriveViewModel.EnumerateDrives();
      if (drives == null || !drives.Any())
      {
        Telemetry.SubmitIssue("Could not find any drives on the system.");
        throw new CalmetoReportException("Calmeto could not find any disk drives on your system. Please contact Calmeto technical support.");
      }
      foreach (var drive in drives)
      {
        drive.Refresh();
        newRoots.Add(drive);
      }

      // Add the root directory for the specified library location too.
      // Otherwise, we won't be able to navigate to it in the file tree.
      var rootDir = getRootDir(ModelMakerOptions.LibraryLocation);
      if (!newRoots.Contains(rootDir))
        newRoots.Add(rootDir);
      return newRoots;
    }

    private static IDirectoryViewModel getRootDir(string libraryLocation)
    {
      // Example: "C:\Lib\Parts" gives "C:\", and "\\srv\share\lib" gives "\\srv\share".
      var rootDir = new DirectoryViewModel(new DirectoryInfo(Path.GetPathRoot(libraryLocation)));
      return rootDir;
    }

    // Get any file servers on the network, and add them as root directories
    private static void addServers(ObservableCollection<IDirectoryViewModel> newRoots)
    {
      var myServer = new ServerEnumerator.ServerEnum(
        ServerEnumerator.ResourceScope.RESOURCE_CONNECTED,
        ServerEnumerator.ResourceType.RESOURCETYPE_ANY,
        ServerEnumerator.ResourceUsage.RESOURCEUSAGE_ALL,
        ServerEnumerator.ResourceDisplayType.RESOURCEDISPLAYTYPE_GENERIC
      );
      foreach (var item in myServer)
      {
        foreach (Share share in ShareCollection.GetShares(item.ToString()))
        {
          newRoots.Add(new DirectoryViewModel(share.Root));
        }
      }
    }

    #region Implementation of File and Directory Management


    #region RefreshMethods
    private void NavigateToDirectory(string directoryPath)
    {
      // A path that does not exist leaves both the tree and the file list as they are.
      if (!Directory.Exists(directoryPath))
        return;

      // Ensure that all directories along the path are expanded
      // so they are visible within the TreeView:
      ExpandPathItems(directoryPath);
      // Refresh the files with the current filter
      RefreshFiles(directoryPath, FileFilter);
    }
    #endregion

      #region PathHandling
    /// <summary>
    /// Example: path "C:\Lib\Sub" with root "C:\Lib" gives "\Sub", then "Sub" after the leading
    /// separator is trimmed. With root "C:\Lib\" it gives "Sub" directly. If the root is not found,
    /// the path is returned unchanged. The caller never passes a blank root, so the last-character
    /// index is valid.
    /// </summary>
    private static string TrimPathRoot(string path, string pathRoot)
    {
      // "C:/abc/xyz" vs "D:/abc" will not match.
      if (path.Length < pathRoot.Length)
      {
        return path;
      }
      var trimmed = path.Replace(pathRoot, "");
      if (trimmed.Length < path.Length)
      {
        // The root was found in the path, otherwise,
        // the path is unchanged
        if (pathRoot[pathRoot.Length-1] != Path.DirectorySeparatorChar)
        {
          // This was probably a problem if we got here
          trimmed = trimmed.TrimStart(Path.DirectorySeparatorChar);
        }
      }
      return trimmed;
    }

    /// <summary>
    /// Splits the specified directory path into a queue of its path segments.
    /// If rootPath is not null or empty, then rootPath is enqueued as the first segment
    /// and removed from directoryPath before the rest is split.
    /// Drive segments keep a trailing directory separator.
    /// </summary>
    /// <param name="directoryPath">The directory path to split.</param>
    /// <param name="rootPath">The root path which becomes the first segment.</param>
    /// <returns></returns>
    private static IEnumerable<string> SplitPath(string directoryPath, string rootPath = null)
    {
      // Example: "C:\Lib\Sub" gives "C:\", "Lib", "Sub". With root "C:\Lib" it gives "C:\Lib",
      // "Sub". Empty segments from doubled or trailing separators are dropped.
      var queue = new Queue<string>(16);
      if (!string.IsNullOrWhiteSpace(rootPath))
      {
        queue.Enqueue(rootPath);
        directoryPath = TrimPathRoot(directoryPath, rootPath);
      }

      if (string.IsNullOrWhiteSpace(directoryPath)) return queue;

      var segments = directoryPath.Split(Path.DirectorySeparatorChar);
      foreach (var seg in segments)
      {
        if (seg == "") continue;
        if (seg[seg.Length - 1] == Path.VolumeSeparatorChar)
          queue.Enqueue(seg + Path.DirectorySeparatorChar);
        else
          queue.Enqueue(seg);
      }
      return queue;
    }

    /// <summary>
    /// This function identifies the folder in the tree view that is the current root of the file tree
    /// starting at the bundled library directory or at the system drives depending on the ShowAllLocations
    /// setting. Then it enters each of the directories making the appropriate sub-directory the root
    /// of the file tree until it reaches the directory specified.
    /// </summary>
    /// <param name="directoryPath"></param>
    private void ExpandPathItems(string directoryPath)
    {
      IDirectoryViewModel dirVM = null;
      if (string.IsNullOrEmpty(directoryPath))
      {
          Telemetry.SubmitIssue("Tried to expand a blank directory path");
          return;
      }

      // This is only reported, and the walk still goes on.
      if (RootDirectories == null)
      {
        Telemetry.SubmitIssue("Tried to expand this path, but no root directories found: "  + directoryPath);
      }

      var segQueue = getSegmentQueue(directoryPath, ShowAllLocations, VirtualRootDirectory, RootDirectories);
      if (segQueue == null)
      {
        Telemetry.SubmitIssue("Could not get the segment queue for " + directoryPath);
        return;
      }

      // Each segment descends one level from the node found for the previous one. The first
      // segment must equal a root's FullName.
      foreach (var seg in segQueue)
      {
        try
        {
          // We go along updating the directory model so that knows which node is selected as we go
          dirVM = getAndExpandDirectoryViewModel(RootDirectories, dirVM, seg);
          if (dirVM == null)
            break;
        }
        catch (NullReferenceException nre)
        {
          Telemetry.SubmitIssue("Problem expanding the component directory: "
                                + directoryPath
                                + ". The problem was " + nre.Message);
          throw;
        }
        catch (Exception)
        {
          throw;
        }
      }

      // Only the last node reached is selected.
      if (dirVM != null && !dirVM.IsSelected)
      {
        dirVM.IsSelected = true;
      }
    }


    /// <summary>
    /// Finds a root whose FullName starts with "\\" followed by the segment. A null result is
    /// passed back by getAndExpandDirectoryViewModel, and ExpandPathItems then stops the walk.
    /// </summary>
    private static IDirectoryViewModel HACK_findDirVMByStart(ObservableCollection<IDirectoryViewModel> rootDirs, string seg)
    {
      foreach (var dir in rootDirs)
      {
        if (dir.FullName.StartsWith(@"\\" + seg))
        {
          return dir;
        }
      }
      Telemetry.SubmitIssue("Could not find the path segment: "
                            + seg
                            + " for the library location " + ModelMakerOptions.LibraryLocation,
        rootDirs);
      return null;
    }


    /// <summary>
    /// This function looks at the fist item in the FullName of the DirectoryViewModel
    /// and will either look for a DirectoryViewModel with a matching FullName in the rootDirs collection
    /// if dirVM is null, or it will look into the SubDirectories of the dirVM and try to find a match 
    /// (searching by name), and returning the result of this dirVM. 
    /// </summary>
    /// <param name="rootDirs"></param>
    /// <param name="dirVM"></param>
    /// <param name="seg"></param>
    /// <returns></returns>
    private static IDirectoryViewModel getAndExpandDirectoryViewModel(ObservableCollection<IDirectoryViewModel> rootDirs,
      IDirectoryViewModel dirVM, string seg)
    {
      // Roots are matched by exact FullName, and subdirectories by Name.
      if (dirVM == null)
      {
        dirVM = rootDirs
          .Where(vm => vm.FullName == seg)
          .FirstOrDefault();
          
        // Hack - handle for the case that we lost the
        // \\ at the start of one of the root directories.
        if (dirVM == null)
        {
          dirVM = HACK_findDirVMByStart(rootDirs, seg);
        }

      }
      else
      {
        // Get the selected Directory's sub-directory with the
        // relevant segment name.
        var subDirs = dirVM.SubDirectories;
        DirectoryViewModel subDirVM = null;
        if (subDirs == null)
        {
          Telemetry.SubmitIssue("Could not find any sub directories of " + dirVM.FullName);
        }
        else
        {
          subDirVM = subDirs
            .Where(vm => vm.Name == seg)
            .FirstOrDefault();
        }

        // If we didn't find it, we will just create a new one
        if (subDirVM == null)
        {
          // This node is built from the combined path and returned, but it is not added to the
          // parent's SubDirectories.
          subDirVM = new DirectoryViewModel(new DirectoryInfo(Path.Combine(dirVM.FullName, seg)), dirVM);
        }
        dirVM = subDirVM;
      }

      // Fill in the sub directories of the selected directory
      // with all its sub-directories
      if (dirVM != null && dirVM.Refresh())
      {
        dirVM.IsExpanded = true;
      }

      return dirVM;
    }

    /// <summary>
    /// Gets a queue of path segments for the specified directory, and the virtual root dir.
    /// </summary>
    /// <param name="directoryPath"></param>
    /// <param name="showAll"></param>
    /// <param name="virtualRootDir"></param>
    /// <param name="rootDirs"></param>
    /// <returns></returns>
    static IEnumerable<string> getSegmentQueue(string directoryPath, bool showAll, string virtualRootDir, ObservableCollection<IDirectoryViewModel> rootDirs)
    {
      // SplitPath would drop the leading backslashes of a UNC path, so its first segment could
      // never match a root's FullName.
      if (directoryPath.StartsWith(@"\\"))
      {
        return getSegmentQueueUNC(directoryPath, showAll, virtualRootDir, rootDirs);
      }

      // The first segment is a drive such as "C:\", which matches a drive root.
      if (showAll)
      {
        return SplitPath(directoryPath);
      }

      // The first segment is the virtual root itself, which matches the single root node.
      return SplitPath(directoryPath, virtualRootDir);
    }

    /// <summary>
    /// Gets a queue of path segments for a UNC path, starting with the full name
    /// of the root directory that the path begins with.
    /// </summary>
    /// <param name="directoryPath"></param>
    /// <param name="showAll"></param>
    /// <param name="virtualRootDir"></param>
    /// <param name="rootDirs"></param>
    /// <returns></returns>
    static IEnumerable<string> getSegmentQueueUNC(string directoryPath, bool showAll, string virtualRootDir, ObservableCollection<IDirectoryViewModel> rootDirs)
    {
      // The first root whose FullName prefixes the path wins. Example with all locations shown:
      // "\\srv\share\lib\a" and root "\\srv\share" give "\\srv\share", "lib", "a". When no root
      // matches, null makes ExpandPathItems stop.
      foreach (var root in rootDirs)
      {
        if (directoryPath.StartsWith(root.FullName))
        {
          var withoutRoot = directoryPath.Substring(root.FullName.Length);
          var items = new List<string>() {root.FullName};
          items.AddRange(SplitPath(withoutRoot));
          return items;
        }
      }

      Telemetry.SubmitIssue("Could not find the root for the UNC path: " + directoryPath, rootDirs);
      return null;
    }
      #endregion

    public void Refresh()
    {
      RefreshFiles(CurrentDirectory, FileFilter);
    }

    /// <summary>
    /// Fills the file list with the files in the directory that match the filter,
    /// or with the suggested components if a suggestion phrase has been entered.
    /// </summary>
    /// <param name="directoryPath"></param>
    /// <param name="fileFilter"></param>
    private void RefreshFiles(string directoryPath, string fileFilter = null)
    {
      // Setting -1 clears SelectedFilePath, which disables Import and resets the preview.
      Files.Clear();
      SelectedFileIndex = -1;      // Unselect
      // Enumeration is lazy, so an access error arises inside the loop. The list then keeps the
      // files added before it.
      try
      {
        // Only do this if the user hasn't entered a suggestion phrase
        if (string.IsNullOrWhiteSpace(SuggestionPhrase))
        {
          var files = EnumerateFilesFilter(directoryPath, fileFilter);
          foreach (var file in files)
          {
            var fileVM = new FileViewModel(file);
            Files.Add(fileVM);
          }
        }
        else
        {
          // Use results from suggestion system
          var suggestions = GetComponentSuggestions(SuggestionPhrase);
          foreach (var suggestion in suggestions)
          {
            // Only suggestions that are files are listed.
            if (suggestion.IsFile)
            {
              var fileVM = new FileViewModel(suggestion.FullPath);
              Files.Add(fileVM);
            }
          }
        }
      }
      catch (UnauthorizedAccessException)
      {
      }
    }
    #endregion
    #endregion

    #region PreviewPane 
    public IProject Diagram { get; private set; }

    private async void UpdatePreviewData(string selectedFilePath)
    {
      Description = "";
      // Captured first so the finally block can restore it even when the load throws.
      UndoManager mainThreadUndoManager = pendingPreviewLoads > 0 ? previewRestoreUndoManager : UndoManager.Instance;
      bool loading = false;
      // .obr files are never loaded and only get the placeholder.
      if (Path.GetExtension(selectedFilePath) == ".obr")
      {
        PreviewData = new DummyViewModel();
        Description = "";
        return;
      }
      try
      {
          // The undo manager is swapped only around the load. Because of the await, other
          // UI-thread code running during the load can see the disabled manager.
          if (File.Exists(selectedFilePath))
            {
          // We don't want to put anything read from the project into the undo stack, as this would be incredibly unintuitive for the user.
          previewRestoreUndoManager = mainThreadUndoManager;
          pendingPreviewLoads++;
          loading = true;
          UndoManager.Instance = new UndoManager(0) { IsActive = false };
          // We only want to preview the component, but not include anything in the Undo
          var project = await ProjectReportHandler.Instance.ProjectService.LoadProjectAsync(selectedFilePath, false);
          if (selectedFilePath != SelectedFilePath)
            return;
          if (String.IsNullOrWhiteSpace(project.Description))
          {
            Description = "No description available.";
          }
          else
          {
            Description = project.Description;
          }
          var vm = new KanBanViewModel(project);
          PreviewData = vm;
          // Diagram is set only here, so it keeps the last loaded project after the selection is
          // cleared or a load fails.
          Diagram = project;
        }
      }
      catch (Exception)
      {
        PreviewData = new DummyViewModel();
        Description = "";
      }
      finally
      {
        if (loading)
          pendingPreviewLoads--;
        if (pendingPreviewLoads == 0)
          UndoManager.Instance = mainThreadUndoManager;
      }
    }
    #endregion

    #region Suggestions

    private IList<IComponentLibraryItem> GetComponentSuggestions(string suggestionPhrase)
    {
      var suggestionIndex = ProjectReportHandler.Instance.ProjectService.SuggestionIndexFile;


      // Without an index file, the list stays empty whenever a phrase is entered.
      if (suggestionIndex == null)
      {
        return new List<IComponentLibraryItem>();
      }

      // A new suggester is built from the index on every refresh.
      var suggester = new Suggester.ComponentSuggesterModel(suggestionIndex);

      suggester.MatchAllWords = ExactPhraseOnly;
      return suggester.SuggestedComponents(suggestionPhrase);
    }
    #endregion
  }
}
