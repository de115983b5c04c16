/*
 * Builds and caches two pieces of static state for a component library folder: a component index
 * and a menu tree of the folder's contents. CreateComponentIndex runs its work only once per
 * process. It loads the index from index.txt in the library folder, or starts a new one when that
 * file is absent. It then updates the index from the library's ".obc" files and publishes it as
 * ComponentIndex.CurrentIndex. GetFileStructureForMenus walks the folder recursively into a
 * LibraryMenuItem tree held in _libraryStructure.
 */
using System;
using System.Collections.Generic;
using System.IO;
using FenbeRo;
using ComponentSuggester;

namespace ModelMaker
{
    public sealed class ComponentMenuHandler
    {
        #region Static Fields

        private static ComponentIndex _componentIndex;
        private static LibraryMenuItem _libraryStructure;
        private const string _indexFileName = "index.txt";
        #endregion

        #region Static Properties

        /// <summary> Has the library index already been rebuilt? </summary>
        private static bool AlreadyRebuiltLibrary { get; set; }

        /// <summary> 
        /// A <see cref="ComponentIndex"/> for the component library.
        /// </summary>
        public static ComponentIndex ComponentIndex => _componentIndex;

        #endregion

        #region Public Static Methods

        /// <summary>
        /// Create or load the index for the component library and update it with the library's current contents.
        /// </summary>
        public static void CreateComponentIndex(DirectoryInfo libraryBaseDirectory)
        {
            // The flag is set only at the end, so an early return or an exception leaves the next
            // call free to try again.
            if (!AlreadyRebuiltLibrary)
            {
                if (libraryBaseDirectory == null)
                    throw new ArgumentNullException(nameof(libraryBaseDirectory));
                if (!libraryBaseDirectory.Exists)
                    throw new ArgumentException("The library location " + libraryBaseDirectory.FullName + " could not be found");

                var componentIndex = createOrUpdateComponentIndex(libraryBaseDirectory);
                // When no index could be obtained, the user is alerted and the method returns
                // without setting the flag, so a later call retries.
                if(componentIndex == null)
                {
                    Messaging.ShowAlert("There was a problem accessing the index for your component library. This is likely to be temporary. If it persists, please check that you have permission to access the directory where your component library is.");
                    return;
                }
                _componentIndex = componentIndex;

                ComponentIndex.UpdateWithCurrentLibrary(new ComponentLibrary(libraryBaseDirectory.FullName, ".obc"), new Models.Project());

                ComponentIndex.CurrentIndex = ComponentIndex;

                // Set last, after the index is stored, updated and published.
                AlreadyRebuiltLibrary = true;
            }
        }

        /// <summary>
        /// For a library folder "Lib" this looks for "Lib/index.txt"; an existing file is loaded,
        /// otherwise a new index is created that refers to that same not-yet-existing path.
        /// </summary>
        private static ComponentIndex createOrUpdateComponentIndex(DirectoryInfo libraryBaseDirectory)
        {
            string indexFile = Path.Combine(libraryBaseDirectory.FullName, _indexFileName);
            if (File.Exists(indexFile))
                return ComponentIndex.CreateFromFile(new FileInfo(indexFile));
            return new ComponentIndex(new FileInfo(indexFile));
        }
        #endregion

        #region Public Static Methods
        public static void GetFileStructureForMenus(DirectoryInfo baseDir, string extension)
        {
            if (baseDir == null)
                throw new ArgumentNullException(nameof(baseDir));
            // The root item stands for baseDir itself and is marked as a directory; any earlier
            // tree in _libraryStructure is replaced.
            _libraryStructure = new LibraryMenuItem(baseDir.Name, baseDir.FullName, true);
            getSubDirsAndFiles(_libraryStructure, baseDir, extension);
        }

        #endregion

        #region Static Methods

        private static void getSubDirsAndFiles(LibraryMenuItem baseMenuItem, DirectoryInfo baseDir, string extension)
        {
            LibraryMenuItem dirMenuItem;
            // Uppercased once here and passed down already uppercased, so every level compares
            // case-insensitively; extension must not be null and must include the leading dot,
            // because FileInfo.Extension does, e.g. ".obc" matches "Pump.OBC".
            var realExtension = extension.ToUpper();

            //add all the directories and their subdirectories etc
            foreach (DirectoryInfo childDir in baseDir.EnumerateDirectories())
            {
                dirMenuItem = new LibraryMenuItem(childDir.Name, childDir.FullName, true);
                baseMenuItem.Children.Add(dirMenuItem);
                // Depth-first recursion, so each directory's subfolders are added to Children
                // before its matching files.
                getSubDirsAndFiles(dirMenuItem, childDir, realExtension);
            }
            //add all the files with our representation format's extension
            foreach (FileInfo file in baseDir.EnumerateFiles())
            {
                // Files with any other extension are left out of the tree; folders are kept even
                // when they hold no matching files.
                if ((file.Extension.ToUpper() ?? "") == (realExtension ?? ""))
                    baseMenuItem.Children.Add(new LibraryMenuItem(Path.GetFileNameWithoutExtension(file.Name), file.FullName, false));
            }
        }

        #endregion

        #region Nested Classes

        /// <summary>
        /// A node in the library menu tree: a display name, the full path in Tag, and for folders
        /// the child items.
        /// </summary>
        private class LibraryMenuItem
        {
            //ctor
            public LibraryMenuItem(string DisplayName, string FullPath, bool IsDir)
            {
                IsDirectory = IsDir;
                Tag = FullPath;
                FriendlyName = DisplayName;

                // Files also get an empty list from the property initializer, so Children is never
                // null for any item.
                if (IsDir)
                    Children = new List<LibraryMenuItem>();
            }

            //Properties
            public string Tag { get; private set; }
            public bool IsDirectory { get; private set; }
            public string FriendlyName { get; private set; }
            public List<LibraryMenuItem> Children { get; private set; } = new List<LibraryMenuItem>();

        }

        #endregion
    }
}
