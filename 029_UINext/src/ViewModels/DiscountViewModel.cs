/*
 * Builds a menu that lists the project's discount nodes and then a fixed "<New discount>" entry.
 * The constructor places the Indices collection and the add entry into the inherited
 * CompositeChildren. It then calls Refresh, which rebuilds Indices from the equation nodes marked
 * IsDiscount. A click reaches OnItemClicked through the inherited ItemClickedCommand and runs
 * either the injected create command or the set command. The menu is refreshed afterwards, so a
 * discount made by the create command is listed at once.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using  System.Windows.Input;
using FenbeRo;
namespace UINext.ViewModels
{
    public class DiscountViewModel : AdderMenuItemViewModel, IDisposable
    {
        public ObservableCollection<MenuItemViewModel> Indices { get; private set; }

        private IProject Model { get; set; }

        MenuItemViewModel AddMenuItem;

        ICommand CreateDiscountCommand;
        ICommand SetDiscountCommand;

        public const string AddDiscountItemName = "<New discount>";

        public DiscountViewModel(IProject project, ICommand createDiscountCommand, ICommand setDiscountCommand)
        {
            this.Model = project;

            this.CreateDiscountCommand = createDiscountCommand ?? throw new ArgumentNullException("createDiscountCommand");
            this.SetDiscountCommand = setDiscountCommand ?? throw new ArgumentNullException("setDiscountCommand");

            Indices = new ObservableCollection<MenuItemViewModel>();

            AddMenuItem = new MenuItemViewModel(AddDiscountItemName, this.ItemClickedCommand);

            // The container wraps the live Indices collection, so the Clear and Add calls in
            // Refresh show in the menu without rebuilding CompositeChildren.
            this.CompositeChildren.Add(new System.Windows.Data.CollectionContainer() { Collection = Indices });
            this.CompositeChildren.Add(AddMenuItem);

            Refresh();
        }

        public override void Refresh()
        {
            Indices.Clear();

            foreach (var node in Model.EquationNodes().Where(x => x.IsDiscount))
            {
                var equationMenuItem = new MenuItemViewModel(node.Name, this.ItemClickedCommand, null, false, node);

                Indices.Add(equationMenuItem);
            }
        }

        protected override void OnItemClicked(object parameter)
        {
            string itemName = parameter as string;
            // A parameter that is not a string, or is empty, is handled like the add entry: it
            // creates a discount and does not set one.
            if (itemName == AddDiscountItemName || string.IsNullOrEmpty(itemName))
            {
                this.CreateDiscountCommand.Execute(null);
            }
            else
            {
                this.SetDiscountCommand.Execute(itemName);
            }
            Refresh();
        }

        #region IDisposable Support
        public void Dispose()
        {
            this.Indices.Clear();
            this.Indices = null;

            if(AddMenuItem != null) AddMenuItem.Dispose();
        }
        #endregion

    }
}
