/*
 * Describes a browsable directory node: its names, its expand and selection state, its child
 * directories, a refresh, and a lookup of a subdirectory by name.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace UINext.ViewModels.FileSystem
{
    public interface IDirectoryViewModel : INotifyPropertyChanged
    {
        string Name { get; }
        string FullName { get; }
        string DisplayName { get; }
        bool IsExpanded { get; set; }
        bool IsSelected { get; set; }
        /// <summary>
        /// The child list holds the concrete DirectoryViewModel type rather than the interface.
        /// </summary>
        ObservableCollection<DirectoryViewModel> SubDirectories { get; }

        bool Refresh();
        IDirectoryViewModel TryFindSubDirectory(string directoryName);
    }
}
