/*
 * Three-button reset prompt. Both confirming buttons return true and differ only in
 * ClearProjectMessages: true for the model button, false for the all button. Cancel returns false
 * and leaves the property at its default of false.
 */
using System.Windows;
using System.Windows.Controls;

namespace UINext.Views.Windows
{
    /// <summary>
    /// Interaction logic for ResetWindow.xaml
    /// </summary>
public partial class ResetWindow : Window
{
    public ResetWindow()
    {
        InitializeComponent();
    }

    public bool ClearProjectMessages { get; private set; }

    private void btnModel_Click(object sender, RoutedEventArgs e)
    {
        ClearProjectMessages = true;
        DialogResult = true;
        Hide();
    }

    private void btnAll_Click(object sender, RoutedEventArgs e)
    {
        ClearProjectMessages = false;
        DialogResult = true;
        Hide();
    }

    private void btnCancel_Click(object sender, RoutedEventArgs e)
    {
        DialogResult = false;
        Hide();
    }
}
}
