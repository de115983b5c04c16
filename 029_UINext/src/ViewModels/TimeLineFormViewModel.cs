/*
 * Supplies the lists for a timeline form: library components tagged by category, and the twelve
 * month names. The constructor fills both once. Components come from the current component index,
 * keeping only files that lie in a subfolder of the configured library location. Each component is
 * tagged with the name of the first folder below that location. Component and Months are plain
 * data holders, and each component carries a selection flag.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using ComponentSuggester;
using UINext.Annotations;
using FenbeRo;

namespace UINext.ViewModels
{
    public class TimeLineFormViewModel : INotifyPropertyChanged
    {

        public ObservableCollection<Component> Components { get; set; }
        public ObservableCollection<Months> Months { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        public TimeLineFormViewModel()
        {
            populateComponents();
            populateMonths();
        }

        private void populateComponents()
        {
            // The collection is created before the null check, so a missing index still leaves an
            // empty, non-null list.
            Components = new ObservableCollection<Component>();
            // Holds the full paths already seen, so a file listed under several index entries is
            // added at most once.
            var tracked = new HashSet<string>();
            string category;

            var componentIndex = ComponentSuggester.ComponentIndex.CurrentIndex;
            if (componentIndex == null)
            {
                // Without an index, the issue is reported through telemetry and no components are
                // listed.
                Telemetry.SubmitIssue("Could not find component index. May be network issue");
                return;
            }

            var libraryLocation = FenbeRo.ModelMakerOptions.LibraryLocation; // path to what is being searched

            foreach (var component in componentIndex)
            {
                foreach (var componentLibraryItem in component.Value)
                {
                    // Folders are skipped, as are paths seen before.
                    if (componentLibraryItem.IsFile && !tracked.Contains(componentLibraryItem.FullPath))
                    {
                        var fullPath = componentLibraryItem.FullPath;

                        if (fullPath.StartsWith( libraryLocation))
                        {
                            fullPath = fullPath.Remove(0, libraryLocation.Length);
                            if (fullPath.StartsWith(Path.DirectorySeparatorChar.ToString()))
                            {
                                fullPath = fullPath.Remove(0, 1);
                            }
                            var doubleStepIn = fullPath.IndexOf(Path.DirectorySeparatorChar);
                            // A file directly in the library folder has no separator left and gets
                            // no category, so it is not listed.
                            if (doubleStepIn >= 0)
                            {
                                
                                category = fullPath.Substring(0, doubleStepIn);
                                // The stored path is the original full path, not the trimmed one.
                                Components.Add(new Component(categoryName: category, componentName: componentLibraryItem.FriendlyName, componentFilePath: componentLibraryItem.FullPath ));
                            }
                        }
                    }
                    // Every item's path is recorded, including folders and items outside the
                    // library, so any later item with the same path is skipped.
                    tracked.Add(componentLibraryItem.FullPath);
                }
            }
            
        }


        /**
         * This function is responsible for populating the month list
         */
        private void populateMonths()
        {
            // Fixed English names in calendar order, starting with January.
            Months = new ObservableCollection<Months>()
            {
                new Months("January"),
                new Months("February"),
                new Months("March"),
                new Months("April"),
                new Months("May"),
                new Months("June"),
                new Months("July"),
                new Months("August"),
                new Months("September"),
                new Months("October"),
                new Months("November"),
                new Months("December")
            };
        }

        /// <summary>
        /// When no name is passed, the caller's member name is used as the property name.
        /// </summary>
        [NotifyPropertyChangedInvocator]
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    //class representing components for the timeline form
    public class Component : INotifyPropertyChanged
    {
        public Component(string categoryName, string componentName, string componentFilePath)
        {
            CategoryName = categoryName;
            ComponentName = componentName;
            ComponentFilePath = componentFilePath;
            // Components start unselected.
            IsSelected = false;
        }

        public string CategoryName { get; set; }
        public string ComponentFilePath { get; set; }
        public string ComponentName { get; set; }
     
        public bool IsSelected { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        [NotifyPropertyChangedInvocator]
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

    }
    //class representing months for the timeline form
    public class Months : INotifyPropertyChanged
    {
        public Months(string monthName)
        {
            MonthName = monthName;
        }

        public string MonthName { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        [NotifyPropertyChangedInvocator]
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

    }
}
