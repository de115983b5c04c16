/*
 * Asks for one date under the given caption. OK copies the picker's value into DateChosen with a
 * true DialogResult, while cancel sets DateChosen to null and returns false.
 */
using FenbeRo;
using System;
using System.Windows;
using System.Windows.Controls;
using ExternalLinks;

namespace UINext.Views.Windows
{
    /// <summary>
    /// Interaction logic for AskForDateForm.xaml
    /// </summary>
    public partial class AskForDateForm : Window
    {
        public AskForDateForm(string caption)
        {
            InitializeComponent();
            Title = caption;
        }

        public DateTime? DateChosen { get; private set; }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
          DateChosen = DateChosenBox.DateTime;
            
            // Setting DialogResult ends a ShowDialog call and hands this value back to the caller.
            DialogResult = true;
            this.Hide();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            DateChosen = null;
            DialogResult = false;
            this.Hide();
        }
    }
}
