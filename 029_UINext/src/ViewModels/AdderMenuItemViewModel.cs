/*
 * Base menu view model: subclasses put their entries into CompositeChildren and send each entry's
 * click through the shared ItemClickedCommand to an overridden OnItemClicked. Here, Refresh and
 * OnItemClicked do nothing.
 */
using System.Windows;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;

namespace UINext.ViewModels
{
    public class AdderMenuItemViewModel : ViewModelBase
    {
        public System.Windows.Data.CompositeCollection CompositeChildren { get; private set; }

        public RelayCommand<object> ItemClickedCommand { get; set; }

        public AdderMenuItemViewModel()
        {
            this.CompositeChildren = new System.Windows.Data.CompositeCollection();
            this.ItemClickedCommand = new RelayCommand<object>(OnItemClicked);
        }

        public virtual void Refresh()
        {
        }

        protected virtual void OnItemClicked(object parameter)
        {

        }
    }
}
