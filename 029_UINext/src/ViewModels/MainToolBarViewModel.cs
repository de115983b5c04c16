/*
 * Gives the toolbar view access to the main window view model, which is set once in the
 * constructor and is read-only from outside.
 */
using GalaSoft.MvvmLight.CommandWpf;
using FenbeRo;
using System.Windows;
using System.Windows.Controls;

namespace UINext.ViewModels
{
    public class MainToolBarViewModel : GalaSoft.MvvmLight.ViewModelBase
    {
        public MainWindowViewModel MainWindow { get; private set; }

        public MainToolBarViewModel(MainWindowViewModel mainWindowViewModel)
        {
            MainWindow = mainWindowViewModel;
        }
    }
}
