// Stand-in for MaterialDesignThemes.Wpf (Card, PopupBox, PopupEx) and MaterialDesignColors (Hue).
// Compile-only: Mono has no WPF.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace MaterialDesignThemes.Wpf
{
    /// <summary>
    /// These are bare controls with no template, and PopupBox's IsPopupOpen only stores a value,
    /// where the library's PopupBox opens or closes its popup.
    /// </summary>
    public class Card : ContentControl
    {
    }

    public class PopupEx : Popup
    {
    }

    public class PopupBox : ContentControl
    {
        public static readonly DependencyProperty IsPopupOpenProperty =
            DependencyProperty.Register("IsPopupOpen", typeof(bool), typeof(PopupBox), new PropertyMetadata(false));

        public bool IsPopupOpen
        {
            get => (bool)GetValue(IsPopupOpenProperty);
            set => SetValue(IsPopupOpenProperty, value);
        }

        public object PopupContent { get; set; }
    }
}

namespace MaterialDesignColors
{
    public class Hue
    {
        public Hue(string name, Color color, Color foreground)
        {
            Name = name;
            Color = color;
            Foreground = foreground;
        }

        public string Name { get; }
        public Color Color { get; }
        public Color Foreground { get; }

        public override string ToString() => Name;
    }
}
