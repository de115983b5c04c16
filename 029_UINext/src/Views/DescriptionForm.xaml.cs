/*
 * A free-text description dialog; OK sets DialogResult true, Cancel sets it false, both hide the
 * window, and DescriptionText reads the box afterward.
 */
using System.Windows;

namespace UINext.Views;

/// <summary>
///     Interaction logic for DescriptionForm.xaml
/// </summary>
public partial class DescriptionForm
{
  public DescriptionForm()
  {
    InitializeComponent();
  }

  private void Button_Click(object sender, RoutedEventArgs e)
  {
    DialogResult = true;
    Hide();
  }

  public string DescriptionText => DescriptionTextBox.Text;

  private void Button_Click_1(object sender, RoutedEventArgs e)
  {
    DialogResult = false;
    Hide();
  }
}
