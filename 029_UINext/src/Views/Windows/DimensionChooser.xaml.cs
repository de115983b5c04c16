/*
 * Lists the given MMDimension items below a leading "<new>" entry, so the user can choose an array
 * to split a named item by. OK stores the selected item in DimensionChosen, and cancel clears it.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using FenbeRo;

namespace UINext.Views.Windows
{
    internal class ColourAndName
    {
        private System.Drawing.Color x;

        public string Name { get; }

        public ColourAndName(System.Drawing.Color x)
        {
            this.x = x;
        }
    }
    /// <summary>
    /// Interaction logic for DimensionChooser.xaml
    /// </summary>
    public partial class DimensionChooser : Window
    {
        private IEnumerable<MMDimension> dims;
        public MMDimension DimensionChosen { get; private set; }

        public DimensionChooser(IEnumerable<MMDimension> dims, string nameOfItemToBreakDown)
        {
            // A null sequence throws before InitializeComponent runs.
            this.dims = dims ?? throw new ArgumentNullException("dims");
            InitializeComponent();
            Title = "Choose the array you want to split " + nameOfItemToBreakDown + " by";
            // "<new>" is added as a plain string and always sits first, ahead of the dimensions.
            DimensionList.Items.Add("<new>");
            foreach (MMDimension d in dims)
            {
                DimensionList.Items.Add(d);
            }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // The as cast gives null when "<new>" or nothing is selected, so a true DialogResult
            // can come with a null DimensionChosen.
            DimensionChosen = DimensionList.SelectedItem as MMDimension;
            DialogResult = true;
            Hide();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            DimensionChosen = null;
            Hide();
        }
    }
}
