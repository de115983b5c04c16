/*
 * Bindable data for one menu entry: its header, command, tooltip, checked state and an optional
 * model object. Child entries nest through Children to form a tree. Apart from Command, each
 * property raises a change notification when its value changes.
 */
using GalaSoft.MvvmLight;
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using UINext.Services;

namespace UINext.ViewModels
{
    public class MenuItemViewModel : ViewModelBase, Services.VmServiceProvider.IMenuItemVmServiceProvider, IDisposable
    {
        object model;
        public object Model { get => model; set => Set(ref model, value); }

        string header;
        public string Header { get => header; set => Set(ref header, value); }
        ObservableCollection<MenuItemViewModel> children;
        public ObservableCollection<MenuItemViewModel> Children { get => children; set => Set(ref children, value); }

        public ICommand Command { get; set; }

        string toolTip;

        public string ToolTip
        {
            get { return toolTip; }
            set { Set(ref toolTip, value); }
        }

        bool isChecked;

        public bool IsChecked
        {
            get { return isChecked; }
            set { Set(ref isChecked, value); }
        }


        /// <summary>
        /// Every argument is optional, so a bare call produces an unchecked "New Menu" item with no
        /// command, tooltip or model.
        /// </summary>
        public MenuItemViewModel(string header = "New Menu", ICommand command = null, string toolTip = null, bool isChecked = false, object model = null)
        {
            Header = header;
            Command = command;
            ToolTip = toolTip;
            IsChecked = isChecked;
            Model = model;
        }

        /// <summary>
        /// Empties the child list and drops it. The children are only removed from the list, not
        /// disposed. Setting Children to null raises a change notification if it was previously
        /// set.
        /// </summary>
        public void Dispose()
        {
            Children?.Clear();
            Children = null;
            children?.Clear();
            children = null;
        }
    }
}
