/*
 * Shows the version number and lets the user run an update check supplied by the caller; a null
 * checker disables the button. The checker's string result picks the message: null or empty means
 * no update, a "!!" prefix carries an error text, and anything else is shown as where the update
 * is.
 */
using System;

#region

using System.Diagnostics;
using System.Windows;
using System.Windows.Input;
using System.Windows.Navigation;

#endregion

namespace UINext.Views;

public partial class AboutBox : Window
  {
    private Func<string> _updateChecker;

    public AboutBox(string versionNumber, Func<string> updateChecker)
    {
                UINext.Views.Util.MaterialDesignReferenceUtil.InitializeMaterialDesign();
                InitializeComponent();
      OpenboxVersion.Text = versionNumber;
      _updateChecker = updateChecker;
      UpdateButton.IsEnabled = _updateChecker != null;
    }

    /// <summary>
    /// Hides the window rather than closing it.
    /// </summary>
    private void Button_Click(object sender, RoutedEventArgs e)
      => Hide();

    private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
    {
      Process.Start(e.Uri.ToString());
    }

    private void CheckForUpdate(object sender, MouseButtonEventArgs e)
    {
      doUpdateCheck();
    }

    /// <summary>
    /// Both the update button and the mouse handler come here, so the null guard also covers the
    /// mouse path, which stays active when the button is disabled.
    /// </summary>
    private void doUpdateCheck()
    {
      if (_updateChecker == null)
        return;
      string result = _updateChecker();
      if (string.IsNullOrEmpty(result))
      {
        MessageBox.Show("There is no update available.");
        return;
      }

      // For example, "!!timeout" is shown as "There was a problem: timeout".
      if (result.StartsWith("!!"))
      {
        MessageBox.Show($"There was a problem: {result.Substring(2)}");
        return;
      }

      MessageBox.Show($"An update is available at: {result}");
    }

    private void UpdateButton_Click(object sender, RoutedEventArgs e)
    {
      doUpdateCheck();
    }
  }
