/*
 * A user control for an equation node in the graph whose constructor builds its content from the
 * paired XAML markup.
 */
#pragma warning restore 1591

using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace UINext.Views
{
    /// <summary>Implements the MyNewEquationNodeControl class. </summary>
    /// <remarks>This is the template for an equation node in the graph.</remarks>
    internal sealed partial class MyNewEquationNodeControl : UserControl
    {
        public MyNewEquationNodeControl()
        {
            // This creates the named elements from the markup and attaches the event handlers
            // declared there, so it must run before any of them are touched.
            InitializeComponent();
        }

        private void NameTextBlock_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
        }

        private void NameTextBlock_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
     
        }

        private void NameTextBox_KeyDown(object sender, KeyEventArgs e)
        {
           
        }


        private void NameTextBox_LostFocus(object sender, RoutedEventArgs e)
        {
    
        }
    }
}
