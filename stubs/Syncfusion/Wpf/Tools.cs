// Stand-in for Syncfusion's WPF tools (Syncfusion.Windows.Tools.Controls): RibbonWindow, Ribbon, Backstage,
// RibbonTab, RibbonBar, DropDownButtonAdv, ComboBoxAdv, ColorPickerPalette. Compile-only: Mono has no WPF.
using System.Collections;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.syncfusion.com/wpf", "Syncfusion.Windows.Tools.Controls")]
[assembly: XmlnsDefinition("http://schemas.syncfusion.com/wpf", "Syncfusion.Windows.Shared")]
[assembly: XmlnsDefinition("http://schemas.syncfusion.com/wpf", "Syncfusion.UI.Xaml.Grid")]

namespace Syncfusion.Windows.Tools.Controls
{
    public class RibbonWindow : Window
    {
    }

    public class Ribbon : ItemsControl
    {
        public Backstage BackStage { get; set; }

        public bool IsBackStageVisible { get; private set; }

        public void ShowBackStage()
        {
            IsBackStageVisible = true;
            if (BackStage != null) BackStage.Visibility = Visibility.Visible;
        }

        public void HideBackStage()
        {
            IsBackStageVisible = false;
            if (BackStage != null) BackStage.Visibility = Visibility.Collapsed;
        }

        /// <summary>The real control restores the user's ribbon layout from its state file; the stand-in keeps its layout.</summary>
        public void LoadRibbonState()
        {
        }
    }

    public class Backstage : ItemsControl
    {
    }

    public class RibbonTab : ItemsControl
    {
        public string Caption { get; set; }
    }

    public class RibbonBar : ItemsControl
    {
        public string Header { get; set; }
    }

    public class DropDownButtonAdv : ContentControl
    {
        public string Label { get; set; }

        public event CancelEventHandler DropDownOpening;

        public bool IsDropDownOpen { get; private set; }

        public void OpenDropDown()
        {
            var args = new CancelEventArgs();
            DropDownOpening?.Invoke(this, args);
            IsDropDownOpen = !args.Cancel;
        }
    }

    public class ComboBoxAdv : ComboBox
    {
        public bool AllowMultiSelect { get; set; }

        /// <summary>
        /// Nothing fills SelectedItems in this stub, and AllowMultiSelect is only stored.
        /// Syncfusion's ComboBoxAdv with AllowMultiSelect keeps SelectedItems in step with what the
        /// user picks.
        /// </summary>
        public IEnumerable SelectedItems { get; set; } = new ObservableCollection<object>();
    }

    public class ColorPickerPalette : Control
    {
        public Color Color { get; set; }

        public ObservableCollection<CustomColor> CustomColorsCollection { get; set; } = new ObservableCollection<CustomColor>();
    }

    public class CustomColor
    {
        public Color Color { get; set; }
        public string ColorName { get; set; }
    }
}
