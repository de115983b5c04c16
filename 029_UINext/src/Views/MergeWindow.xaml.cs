/*
 * Dialog that settles a clash between two equation nodes by letting the user pick a name, a
 * formula, or to keep both under a suffix. The constructor shows the name choice only when the
 * names differ, and the formula choice only when both formulas are non-empty and differ. OK,
 * Cancel and Duplicate store their outcome in the public properties and then hide the window
 * instead of closing it. The caller reads those properties from the same instance afterwards.
 */
using System;
using System.Windows;
using System.Diagnostics.CodeAnalysis;
using FenbeRo;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for MergeWindow.xaml
    /// </summary>
    public partial class MergeWindow : Window
    {
        public MergeWindow(IEquationNode originalNode, IEquationNode newNode)
        {
            InitializeComponent();

            _originalNode = originalNode;
            _newNode = newNode;

            // Equal names leave nothing to choose, so choosingName stays false and OK returns an
            // empty NewName.
            if (_newNode.Name == _originalNode.Name)
            {
                NameBox.Visibility = System.Windows.Visibility.Hidden;
                Title = "Choose how to merge " + _originalNode.Name;
                choosingName = false;
            }
            else
            {
                NameBox.IsEnabled = true;
                NameBox.Header = "Choose the name for the merged item";
                NameVar1.Visibility = System.Windows.Visibility.Visible;
                NameVar2.Visibility = System.Windows.Visibility.Visible;
                NameVar1.Content = originalNode.Name;
                NameVar2.Content = newNode.Name;
                choosingName = true;
            }

            string eq1= originalNode.EquationOBXInternal;
            string eq2 = newNode.EquationOBXInternal;
            // A side with no formula has nothing to offer, so the box is hidden. For example, eq1
            // "a+b" with an empty eq2 hides it just as two equal formulas do.
            if (eq1==eq2 || String.IsNullOrEmpty(eq1)|| String.IsNullOrEmpty(eq2))
            {
                FormulaBox.Visibility = System.Windows.Visibility.Hidden;
                choosingFormula = false;
            }
            else
            {
                FormulaBox.IsEnabled = true;
                FormulaBox.Header = "Choose the formula that will apply";
                FormulaVar1.Visibility = System.Windows.Visibility.Visible;
                FormulaVar2.Visibility = System.Windows.Visibility.Visible;
                FormulaVar1.Content = "Original: " + eq1;
                FormulaVar2.Content = "New     : " + eq2;
                choosingFormula = true;
            }

        }

        public bool? ConstantSeriesSet { get; private set; }

        /// <summary>
        /// Gets the primary node. The formula for this node will be used
        /// </summary>
        public IEquationNode PrimaryNode { get; private set; }

        /// <summary>
        /// Determines if the name of the node is overriden with a new value
        /// </summary>
        public string NewName { get; private set; }
        
        /// <summary>
        /// Holds a string name if the duplicate option is chosen. The original HAS to be the first item
        /// because won't know what row or accounts we are using from the input. The output merge won't care
        /// because news can be recalcualted.
        /// </summary>
        public string SuffixForSecondItem { get; private set; }

        private IEquationNode _originalNode;
        private IEquationNode _newNode;

        /// <summary>
        /// These flags record which groups were shown, so OK ignores the radio buttons in a hidden
        /// group.
        /// </summary>
        private bool choosingName;
        private bool choosingFormula;

        private void BtnOK_Click(object sender, RoutedEventArgs e)
        {
            if (choosingFormula)
            {
                // Only a checked second option picks the new node; any other state, including
                // neither button checked, falls back to the original node.
                if (FormulaVar2.IsChecked == true)
                    PrimaryNode = _newNode;
                else
                    PrimaryNode = _originalNode;
            }
            else
                PrimaryNode = null;


            if (choosingName)
            {
                // Here the first option is tested instead, so with neither button checked the new
                // node's name wins.
                if (NameVar1.IsChecked == true)
                    NewName = _originalNode.Name;
                else
                    NewName = _newNode.Name;
            }
            else
                NewName = "";

            // A result that is already set is left as it is; only an unset result becomes true.
            if (!DialogResult.HasValue)
                DialogResult = true;

            ConstantSeriesSet = null;
            Hide();
        }

        /// <summary>
        /// Cancel leaves the same outputs as an OK with no choices shown (null node, empty name),
        /// so the caller has to look at DialogResult to tell them apart.
        /// </summary>
        private void BtnCancel_Click(object sender, RoutedEventArgs e)
        {
            PrimaryNode = null;
            NewName = "";
            
            ConstantSeriesSet = null;

            if (!DialogResult.HasValue)
                DialogResult = false;
            Hide();
        }


        private void btnDuplicate_Click(object sender, RoutedEventArgs e)
        {
            // Interaction.InputBox returns an empty string when the user cancels; in that case
            // nothing is set and the dialog stays open.
            string suffix = Microsoft.VisualBasic.Interaction.InputBox("The original item will be called '" + _originalNode.Name + "'. What suffix do you want for the new item?", "Calmeto", "");

            if (!String.IsNullOrEmpty(suffix))
            {
                // PrimaryNode and NewName are not touched here. A caller tells this outcome apart
                // by SuffixForSecondItem, which only this handler sets.
                DialogResult = true;
                SuffixForSecondItem = suffix;
                Hide();
            }
        }
    }
}
