/*
 * An empty view model with no state and a constructor that does nothing.
 */
using GalaSoft.MvvmLight;

namespace UINext.ViewModels
{
    public class DummyViewModel : ViewModelBase
    {
        public DummyViewModel()
        {
         
        }
    }
}
