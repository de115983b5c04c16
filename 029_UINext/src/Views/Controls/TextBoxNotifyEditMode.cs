/*
 * A TextBox with an IsInEditMode bool dependency property, default false, that this class never
 * sets itself; it is left for bindings or styles to use.
 */
using System.Windows;
using System.Windows.Controls;

namespace UINext.Views.Controls;

public class TextBoxNotifyEditMode : TextBox
{
    public static readonly DependencyProperty IsInEditModeProperty =
        DependencyProperty.Register("IsInEditMode", typeof(bool), typeof(TextBoxNotifyEditMode), new PropertyMetadata(false));

    public bool IsInEditMode
    {
        get { return (bool)GetValue(IsInEditModeProperty); }
        set { SetValue(IsInEditModeProperty, value); }
    }
}
