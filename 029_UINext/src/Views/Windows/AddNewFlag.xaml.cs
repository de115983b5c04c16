/*
 * Collects a flag name and a flag kind from radio buttons, then builds a flag description through
 * the injected describer, using default dates based on the current time. Enter or the add button
 * validates the name and can reject a name already present in the project. It then creates the
 * flag, stores it for FlagToCreate and hides the window. Escape or cancel clears the stored flag
 * and hides the window. Callers read FlagToCreate once the window is hidden; null means the user
 * cancelled.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.VisualBasic;
using FenbeRo;

namespace UINext.Views.Windows
{
    /// <summary>
    /// Interaction logic for AddNewFlag.xaml
    /// </summary>
    public partial class AddNewFlag : Window
    {
        private IFactorFactory _factorFactory;
        private IFlagDescription _flagDescriber;
        private IFlagDescription _newFlag;
        private IProject _diag;
        private bool _warnIfNameExists;
        /// <summary>
        /// A non-empty flagName is written into the name box and the box is disabled, so the user
        /// can only choose the flag kind.
        /// </summary>
        public AddNewFlag(IProject diag, bool warnIfNameExists, IFactorFactory factorFactory, IFlagDescription flagDescriber, string flagName = "")
        {
            InitializeComponent();
            _diag = diag;
            _warnIfNameExists = warnIfNameExists;
            if (!string.IsNullOrEmpty(flagName))
            {
                txtName.Text = flagName;
                txtName.IsEnabled = false;
            }
            _factorFactory = factorFactory;
            _flagDescriber = flagDescriber;
        }
        public IFlagDescription FlagToCreate { get { return _newFlag; } }

        /// <summary>
        /// Returns null when the name box is empty or the type is not one of the five handled
        /// kinds. A BetweenDate flag runs from now to the same time one day later, so a start at
        /// 10:00 ends at 10:00 the next day.
        /// </summary>
        private IFlagDescription newFlag(FlagType type)
        {
            if (string.IsNullOrEmpty(txtName.Text))
            {
                return null;
            }
            switch (type)
            {
                case FlagType.AfterDate:
                case FlagType.UntilDate:
                case FlagType.OnDate:
                    // All three single-date kinds share one overload that differs only by the type
                    // argument, and each starts from the current time.
                    return _flagDescriber.Create(txtName.Text, type, DateTime.Now, "", _diag);
                case FlagType.Periodic:
                    int n = 1;
                    // The periodic overload takes no type argument; it receives the current time
                    // and a count of 1.
                    return _flagDescriber.Create(txtName.Text, DateTime.Now, n, "", _diag);
                case FlagType.BetweenDate:
                    return _flagDescriber.Create(txtName.Text, DateTime.Now, DateAndTime.DateAdd(DateInterval.Day, 1d, DateAndTime.Now), "", _diag);
                default:
                    return null;
            }
        }
        private void enterPressed()
        {
            if (string.IsNullOrEmpty(txtName.Text))
            {
                MessageBox.Show("You must enter a name for the flag.");
                return;
            }
            // The lookup uses the name after AppendFlagAsNecessary has transformed it, not the raw
            // text, so the check matches how the flag would be stored.
            if (_warnIfNameExists)
            {
                if (_diag.FindEqnNodeByName(_factorFactory.AppendFlagAsNecessary(txtName.Text), false) != null)
                {
                    MessageBox.Show("A flag called " + txtName.Text + " already exists");
                    return;
                }
            }
            // These checks run in order, and each checked button overwrites _newFlag.
            // GetValueOrDefault treats an indeterminate (null) state as unchecked.
            if (rdoAfterDate.IsChecked.GetValueOrDefault())
            {
                _newFlag = newFlag(FlagType.AfterDate);
            }
            if (rdoUntilDate.IsChecked.GetValueOrDefault())
            {
                _newFlag = newFlag(FlagType.UntilDate);
            }
            if (rdoOnDate.IsChecked.GetValueOrDefault())
            {
                _newFlag = newFlag(FlagType.OnDate);
            }
            if (rdoPeriodic.IsChecked.GetValueOrDefault())
            {
                _newFlag = newFlag(FlagType.Periodic);
            }
            if (rdoBetweenDates.IsChecked.GetValueOrDefault())
            {
                _newFlag = newFlag(FlagType.BetweenDate);
            }
            // A null result from newFlag shows this message and leaves the window open, so the
            // user can correct the input.
            if (_newFlag == null)
            {
                MessageBox.Show("Invalid parameters. Please check and try again");
                return;
            }
            // Hide, rather than Close, keeps the window object alive so the caller can still read
            // FlagToCreate.
            Hide();
        }
        private void cancelPressed()
        {
            // Clearing the field makes a caller that reads FlagToCreate after a cancel see null.
            _newFlag = null;
            Hide();
        }

        /// <summary>
        /// Both keys are marked handled so that Escape and Return are not processed again further
        /// along the event route.
        /// </summary>
        private void NewFlag_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                cancelPressed();
                e.Handled = true;
            }
            if (e.Key == Key.Return)
            {
                enterPressed();
                e.Handled = true;
            }
        }

        private void btnCancel_Click_1(object sender, RoutedEventArgs e)
        {
            cancelPressed();
        }

        private void btnAddFlag_Click_1(object sender, RoutedEventArgs e)
        {
            enterPressed();
        }
    }
}
