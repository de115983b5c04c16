/*
 * Builds a menu listing the project's index nodes, with a fixed "<New index>" entry after them.
 * The constructor checks both commands, puts the Indices collection and the add entry into
 * CompositeChildren, and fills Indices through Refresh. Refresh clears Indices and adds one menu
 * item, holding the node itself, for each equation node whose IsIndex is true. On a click,
 * OnItemClicked runs CreateIndexCommand for the add entry or SetIndexCommand with the item name.
 * It then refreshes, so a newly created index is shown.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using FenbeRo;

namespace UINext.ViewModels
{
    public class IndexViewModel : AdderMenuItemViewModel, IDisposable
    {
        public ObservableCollection<MenuItemViewModel> Indices { get; private set;}

        private IProject Model { get; set; }

        MenuItemViewModel AddMenuItem;

        ICommand CreateIndexCommand;
        ICommand SetIndexCommand;

        public const string AddIndexItemName = "<New index>";

        public IndexViewModel(IProject project, ICommand createIndexCommand, ICommand setIndexCommand)
        {
            this.Model = project;

            this.CreateIndexCommand = createIndexCommand ?? throw new ArgumentNullException("createIndexCommand");
            this.SetIndexCommand = setIndexCommand ?? throw new ArgumentNullException("setIndexCommand");

            Indices = new ObservableCollection<MenuItemViewModel>();

            AddMenuItem = new MenuItemViewModel(AddIndexItemName, this.ItemClickedCommand);

            // Because the collection is wrapped in a container and not copied, later changes to
            // Indices show in the composite menu.
            this.CompositeChildren.Add(new System.Windows.Data.CollectionContainer() { Collection = Indices });
            this.CompositeChildren.Add(AddMenuItem);

            Refresh();
        }

        public override void Refresh()
        {
            Indices.Clear();

            foreach(var node in Model.EquationNodes().Where(x => x.IsIndex))
            {
                var equationMenuItem = new MenuItemViewModel(node.Name, this.ItemClickedCommand, null, false, node);

                Indices.Add(equationMenuItem);
            }
        }

        protected override void OnItemClicked(object parameter)
        {
            string itemName = parameter as string;
            // A null, empty or non-string parameter is treated as the add entry, so it creates an
            // index and sets none.
            if(itemName == AddIndexItemName || string.IsNullOrEmpty(itemName))
            {
                this.CreateIndexCommand.Execute(null);
            }
            else
            {
                this.SetIndexCommand.Execute(itemName);
            }
            Refresh();
        }

        #region IDisposable Support
        public void Dispose()
        {
            this.Indices.Clear();
            this.Indices = null;

            if (AddMenuItem != null) AddMenuItem.Dispose();
        }
        #endregion
    }

}
