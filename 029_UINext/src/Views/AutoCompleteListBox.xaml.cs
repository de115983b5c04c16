/*
 * A user control that reports an item chosen from its inner list through a bindable string
 * property. Only releasing the left mouse button over the list changes that property. The other
 * mouse, focus and key handlers have empty bodies.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for AutoCompleteListBox.xaml
    /// </summary>
    public partial class AutoCompleteListBox : UserControl
    {
        public static readonly DependencyProperty SelectedValueProperty = DependencyProperty.Register("SelectedValue",
            typeof(string), typeof(AutoCompleteListBox), new PropertyMetadata(null));

        public string SelectedValue
        {
            get { return (string)GetValue(SelectedValueProperty); }
            set { SetValue(SelectedValueProperty, value); }
        }

        #region Constructor

        public AutoCompleteListBox()
        {
            InitializeComponent();
        }
        #endregion

        private void AutoCompleteListBox_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void AutoCompleteListBox_GotFocus(object sender, RoutedEventArgs e)
        {
        }
        private void ItemList_KeyDown(object sender, KeyEventArgs e)
        {

        }
        private void ItemList_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        /// <summary>
        /// Copies the list's current selection into SelectedValue as text when the mouse is
        /// released, or clears it to null when nothing is selected.
        /// </summary>
        private void ItemList_OnMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (ItemList.SelectedValue == null)
            {
                SelectedValue = null;
            }
            else
            {
                SelectedValue = ItemList.SelectedValue.ToString();
            }
        }
    }
}
