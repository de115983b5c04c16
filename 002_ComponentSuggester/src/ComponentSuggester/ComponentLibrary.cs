/*
 * Builds a tree of library items from a folder. Each subfolder becomes a child, built recursively,
 * followed by the files whose extension matches case-insensitively.
 */
using System;
using System.IO;
using FenbeRo;

namespace ComponentSuggester
{
    public class ComponentLibrary : IComponentLibrary
    {
        private readonly DirectoryInfo _mainLibraryDirectory;
        private readonly string _componentFileExtension;

        public ComponentLibrary(string libraryLocation, string componentFileExtension)
        {
            // Fails early on a missing folder, so ComponentLibraryStructure can enumerate it
            // directly.
            if (!Directory.Exists(libraryLocation)) throw new ArgumentException("Cannot find library at " + libraryLocation);
            _mainLibraryDirectory = new DirectoryInfo(libraryLocation);
            _componentFileExtension = componentFileExtension;
        }

        public IComponentLibraryItem ComponentLibraryStructure()
        {
            return componentLibraryStructure(_mainLibraryDirectory, _componentFileExtension);
        }

        private static IComponentLibraryItem componentLibraryStructure(DirectoryInfo folderLocation, string componentFileExtension)
        {
            var targetExtension = componentFileExtension.ToUpper();
            var rootFolder = new ComponentLibraryItem(folderLocation);
            foreach (var directory in folderLocation.EnumerateDirectories())
            {
                var directoryStructure = componentLibraryStructure(directory, componentFileExtension);
                rootFolder.Children.Add(directoryStructure);
            }

            foreach (var file in folderLocation.EnumerateFiles())
            {
                // FileInfo.Extension includes the dot, so the extension must be given as ".cmp",
                // which also matches "Pump.CMP". Folders without matching files are still added,
                // with no children.
                if (file.Extension.ToUpper() != targetExtension) continue;

                var attachedFile = new ComponentLibraryItem(file);
                rootFolder.Children.Add(attachedFile);
            }

            return rootFolder;
        }
    }
}
