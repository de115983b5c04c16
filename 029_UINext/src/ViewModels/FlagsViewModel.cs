/*
 * Builds a menu of the project's flag nodes, followed by a fixed "<New flag>" entry. Flags and the
 * add entry are placed in CompositeChildren once, in the constructor. Refresh then clears Flags
 * and refills it with a menu item for each equation node whose IsFlag is set. Clicks come through
 * the inherited ItemClickedCommand into OnItemClicked, which calls the create command for the add
 * entry or the set command with the clicked name. It ends with Refresh, so the list matches the
 * project again.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using FenbeRo;

namespace UINext.ViewModels
{
    public class FlagsViewModel : AdderMenuItemViewModel, IDisposable
    {
        public ObservableCollection<MenuItemViewModel> Flags { get; private set; }

        private IProject Model { get; set; }

        MenuItemViewModel AddMenuItem;
        ICommand CreateFlagCommand;
        ICommand SetFlagCommand;

        public const string AddNewFlagName = "<New flag>";

        public FlagsViewModel(IProject project, ICommand createFlagCommand, ICommand setFlagCommand)
        {
            this.Model = project;

            this.CreateFlagCommand = createFlagCommand ?? throw new ArgumentNullException("createFlagCommand");
            this.SetFlagCommand = setFlagCommand ?? throw new ArgumentNullException("setFlagCommand");

            Flags = new ObservableCollection<MenuItemViewModel>();

            AddMenuItem = new MenuItemViewModel(AddNewFlagName, this.ItemClickedCommand);

            // The CollectionContainer keeps Flags inside the composite, so each Refresh changes
            // the shown entries in place and the add entry stays last.
            this.CompositeChildren.Add(new System.Windows.Data.CollectionContainer() { Collection = Flags });
            this.CompositeChildren.Add(AddMenuItem);

            Refresh();
        }

        public override void Refresh()
        {
            Flags.Clear();

            foreach (var node in Model.EquationNodes().Where(n => n.IsFlag))
            {
                var menuItem = new MenuItemViewModel(node.Name, ItemClickedCommand, null, false, node);
                Flags.Add(menuItem);
            }
        }

        protected override void OnItemClicked(object parameter)
        {
            string itemName = parameter as string;

            // Any parameter that is not a non-empty string counts as the add entry and runs
            // CreateFlagCommand with a null argument.
            if (itemName == AddNewFlagName || string.IsNullOrEmpty(itemName))
            {
                CreateFlagCommand.Execute(null);
            }
            else
            {
                SetFlagCommand.Execute(itemName);
            }
            Refresh();
        }

        #region IDisposable Support
        public void Dispose()
        {
            this.Flags.Clear();
            this.Flags = null;

            if (AddMenuItem != null) AddMenuItem.Dispose();
        }
        #endregion

    }

}
