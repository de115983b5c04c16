using GalaSoft.MvvmLight;
using ModelMaker;
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Security;

namespace UINext.ViewModels.FileSystem
{
  /// <summary>
  /// Tree node for one folder. SubDirectories stay empty until Refresh is called.
  /// </summary>
  public class DirectoryViewModel : ViewModelBase, IDirectoryViewModel
  {
    private bool isVirtualRoot;
    private bool isExpanded;
    private bool isSelected;

    #region Properties
    public DirectoryInfo Model { get; }
    public string FullName { get { return Model.FullName; } }

    public string Name { get { return Model.Name; } }

    public string DisplayName
    {
      get
      {
        // Virtual root directories are a virtual FS construct,
        // and should be displayed using their full names.
        return isVirtualRoot ? FullName : Name;
      }
    }

    public bool IsVirtualRoot
    {
      get { return isVirtualRoot; }
      set
      {
        Set<bool>("IsVirtualRoot", ref isVirtualRoot, value);
      }
    }

    public IDirectoryViewModel Parent { get; protected set; }

    /// <summary>
    /// This collection contains sub-directories of this one
    /// </summary>
    public ObservableCollection<DirectoryViewModel> SubDirectories { get; private set; }
    
    /// <summary>
    /// Indicates whether this directory has been expanded on the navigation panel (so that sub-directories should be shown).
    /// </summary>
    public bool IsExpanded
    {
      get { return isExpanded; }
      set
      {
        // Only a change to expanded triggers Refresh. Collapsing keeps whatever SubDirectories
        // already hold.
        if (Set<bool>("IsExpanded", ref isExpanded, value) && isExpanded)
        {
          Refresh();
        }
      }
    }

    /// <summary>
    /// Indicates whether this directory has been selected by the user on the navigation panel.
    /// </summary>
    public bool IsSelected
    {
      get { return isSelected; }
      set
      {
        Set<bool>("IsSelected", ref isSelected, value);
      }
    }

    #endregion

    #region Constructors
    /// <summary>
    /// Creates a new DirectoryViewModel for the passed in path.
    /// </summary>
    /// <param name="directoryPath"></param>
    public DirectoryViewModel(string directoryPath, IDirectoryViewModel parent = null)
      : this(new DirectoryInfo(directoryPath), parent)
    {
    }

    public DirectoryViewModel(DirectoryInfo dirInfo, IDirectoryViewModel parent = null)
    {
      Model = dirInfo;
      SubDirectories = new ObservableCollection<DirectoryViewModel>();
      // The field is already false, so this triggers no Refresh.
      IsExpanded = false;
    }
    #endregion

    public override string ToString()
    {
      return "DirectoryViewModel '" + Model.Name + "'";
    }

    /// <summary>
    /// Compares our SubDirectories with the actual contents of the file system.
    /// New Directories are added, missing ones are removed.
    /// </summary>
    public bool Refresh()
    {
      // A missing folder returns false and leaves SubDirectories unchanged.
      if (!Model.Exists)
        return false;
      IEnumerable<string> oldSubdirs;
      IEnumerable<string> newSubdirs;
      try
      {
        Model.Refresh();
        // This is a lazy query over SubDirectories. It has to be consumed by Diff before the loops
        // below modify the collection.
        oldSubdirs = SubDirectories.Select(vm => vm.FullName);
        // Hidden folders are never listed.
        newSubdirs = Model
          .GetDirectories().Where(x => (x.Attributes & FileAttributes.Hidden) != FileAttributes.Hidden)
          .Select(di => di.FullName);
      }
      catch (DirectoryNotFoundException de)
      {
        Telemetry.SubmitException(de);
        return false;
      }
      catch (SecurityException)
      {
        Telemetry.SubmitIssue("Could not access the sub directories for " + FullName);
        return false;
      }
      catch (UnauthorizedAccessException)
      {
        Telemetry.SubmitIssue("Could not access the sub directories for " + FullName);
        return false;
      }
      IEnumerable<string> added, removed;
      // Nodes are compared by FullName, so folders still present keep their existing nodes and
      // state.
      NameDiffer.Diff(oldSubdirs, newSubdirs, out added, out removed);
      foreach (var name in removed)
      {
        // Removed names come from the old list, so First always finds a node.
        var dir = SubDirectories.Where(vm => vm.FullName == name).First();
        SubDirectories.Remove(dir);
      }
      foreach (var item in added)
      {
        // Folders that cannot be accessed are skipped without a report.
        try
        {
          var dir = new DirectoryViewModel(item);
          SubDirectories.Add(dir);
        }
        catch (SecurityException e)
        {
          // Nothing to do, we are not allowed to access this file/folder
        }
        catch (UnauthorizedAccessException e)
        {
          // Nothing to do, we are not allowed to access this file/folder
        }
      }
      
      return true;
    }

    /// <summary>
    /// Enumerates the directories in the specified path.
    /// </summary>
    /// <param name="path"></param>
    /// <returns></returns>
    public static IList<DirectoryViewModel> EnumerateDirectories(string path)
    {
      // No hidden-folder filter applies here. A missing path throws.
      var directories = new List<DirectoryViewModel>();
      foreach (var dirname in System.IO.Directory.EnumerateDirectories(path))
      {
        var vm = new DirectoryViewModel(dirname);
        directories.Add(vm);
      }
      return directories;
    }

    /// <summary>
    /// Returns the first subdirectory that has the specified directory name
    /// as its FullName attribute, or null if no subdirectory matched.
    /// </summary>
    /// <param name="directoryName"></param>
    /// <returns></returns>
    public IDirectoryViewModel TryFindSubDirectory(string directoryName)
    {
      // Matches on FullName, not on the short name.
      return SubDirectories
        .Where(dr => dr.FullName == directoryName)
        .FirstOrDefault();
    }
  }
}
