/*
 * Lets the user pick a colour and choose how widely to apply it. The constructor seeds the
 * Syncfusion picker with a grey default and turns the caller's heading colours into custom
 * swatches. Each apply button copies the picked colour into Color, records the scope in Result,
 * sets DialogResult to true and hides the window. Cancel sets DialogResult to false, so callers
 * should check it before reading Color or Result.
 */
using System.Windows;
using System.Windows.Input;
using Syncfusion.Windows.Tools.Controls;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Media;
using System.Windows.Controls;


namespace UINext.Views.Windows
{
    /// <summary>
    /// Interaction logic for sectionColorChooser.xaml
    /// </summary>
    public partial class sectionColorChooser : Window
    {
        public enum whatToColor { Section, SectionsSheet, AllSections }

        public sectionColorChooser(bool sheetSelected, Dictionary<System.Drawing.Color, string> currentHeadingColours)
        {
            InitializeComponent();
            colorPicker.Color = defaultSheetColour();
             btnAllSections.IsEnabled = true;
            btnSectionsSheet.IsEnabled = true;

             // Only the label changes here; the button still reports whatToColor.Section either
             // way.
             if (sheetSelected)
                btnSection.Content = "This sheet";
            else
                btnSection.Content = "This section";

            if (currentHeadingColours != null)
            {
                var customColours = new ObservableCollection<CustomColor>();
                foreach (KeyValuePair<System.Drawing.Color, string> item in currentHeadingColours)
                {
                    var x = new CustomColor();
                    // Copies each channel, including alpha, from the System.Drawing colour into a
                    // WPF colour, so a key of A=255, R=255, G=0, B=0 keeps its opacity and hue.
                    x.Color = new System.Windows.Media.Color { A = item.Key.A, B = item.Key.B, G = item.Key.G, R = item.Key.R };
                    x.ColorName = item.Value;
                    customColours.Add(x);
                }
                // A null dictionary leaves the picker's own custom colours in place, while an
                // empty one gives an empty collection.
                colorPicker.CustomColorsCollection = customColours;
            }

        }

        /// <summary>
        /// Keeps its default of Section when the dialog is cancelled.
        /// </summary>
        public whatToColor Result { get; private set; }

        public Color Color { get; private set; }

        private void btnSection_Click(object sender, RoutedEventArgs e)
        {
            Color = colorPicker.Color;
            Result = whatToColor.Section;
            DialogResult = true;
            Hide();
        }

        private void btnSectionsSheet_Click(object sender, RoutedEventArgs e)
        {
            Color = colorPicker.Color;
            Result = whatToColor.SectionsSheet;
            DialogResult = true;
            Hide();
        }

        private void btnAllSections_Click(object sender, RoutedEventArgs e)
        {
            Color = colorPicker.Color;
            Result = whatToColor.AllSections;
            DialogResult = true;
            Hide();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            // Color and Result stay unset on this path.
            DialogResult = false;
            Hide();
        }

        private void Reset_Click(object sender, RoutedEventArgs e)
        {
            colorPicker.Color = defaultSheetColour();
        }

        /// <summary>
        /// Both the constructor and Reset use this neutral grey, with 216 on each channel.
        /// </summary>
        private static Color defaultSheetColour() => Color.FromRgb(216, 216, 216);
    }


}
