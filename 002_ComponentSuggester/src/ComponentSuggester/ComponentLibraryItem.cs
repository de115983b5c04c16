/*
 * Represents one node of the component library tree, either a folder or a component file. A file
 * node takes its name without extension and its UTC write time, which the index compares with its
 * last save, while a folder node keeps the default time. For a file, RunOnClick hands out a
 * command that asks the project to load that path; a folder gives null.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Input;
using FenbeRo;

namespace ComponentSuggester
{
    public class ComponentLibraryItem: IComponentLibraryItem
    {
        public bool IsFile { get; set; }
        public string FriendlyName { get; set; }
        public string FullPath { get; set; }
        public string Description { get; set; }

        public ICommand RunOnClick(IProject project)
        {
            if (IsFile) return new LoadModuleCommand(FullPath, project);
            return null;
        }

        /// <summary>
        /// Both other constructors chain here, so Children starts as an empty list and HasChildren
        /// can be read on any item built this way.
        /// </summary>
        public ComponentLibraryItem()
        {
            Children = new List<IComponentLibraryItem>();
        }
        public ComponentLibraryItem(DirectoryInfo item): this()
        {
            FriendlyName = item.Name;
            FullPath = item.FullName;
            IsFile = false;
        }

        public ComponentLibraryItem(FileInfo item): this()
        {
            FriendlyName = Path.GetFileNameWithoutExtension(item.Name);
            FullPath = item.FullName;
            LastUpdated = item.LastWriteTimeUtc;
            IsFile = true;
        }

        public IList<IComponentLibraryItem> Children { get; set; }

        /// <summary>
        /// A file and an empty folder both report false, which is why the index treats them alike
        /// as leaves.
        /// </summary>
        public bool HasChildren => Children.Any();

        public DateTime LastUpdated { get; set; }

        private class LoadModuleCommand : ICommand
        {
            private string _fullPath;
            private IProject _project;

            public LoadModuleCommand(string fullPath, IProject project)
            {
                _fullPath = fullPath;
                _project = project;
            }

            public event EventHandler CanExecuteChanged;

#pragma warning disable 67
            public bool CanExecute(object parameter)
            {
                return true;
            }

            /// <summary>
            /// The command parameter is ignored; the path fixed at creation is always the one sent.
            /// </summary>
            public void Execute(object parameter)
            {
                _project.RaiseModuleLoadRequested(_fullPath);
            }
        }
    }
}
