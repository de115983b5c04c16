/*
 * Shows equation nodes as a checklist so the user can pick which inputs to vary. Each node is
 * wrapped in an InputNodeChecked that carries its own check state. OK succeeds only if at least
 * one item is ticked. Callers then read Results and filter on IsChecked.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace UINext.Views.Windows
{
    /// <summary>
    /// Adds check and enable state to an equation node; the wrapper starts unchecked and enabled,
    /// and Name reads straight through to the node.
    /// </summary>
    public class InputNodeChecked: ICheckable
    {
        public InputNodeChecked(IEquationNode baseNode)
        {
            BaseNode = baseNode;
            IsChecked = false;
            IsEnabled = true;
        }
        public IEquationNode BaseNode { get; private set; }
        public string Name { get { return BaseNode.Name; } }
        public bool IsChecked { get; set; }
        public bool IsEnabled { get; set; }
    }

    /// <summary>
    /// Interaction logic for AskToVaryInputsByDim.xaml
    /// </summary>
    public partial class AskToVaryInputsByDim : Window
    {
        public AskToVaryInputsByDim(string title, IEnumerable<IEquationNode> inputs)
        {
            // Null or empty inputs are rejected before the window is built, so the dialog never
            // opens with nothing to pick.
            if(inputs == null)
            {
                throw new ArgumentNullException("inputs");
            }
            if(!inputs.Any())
            {
                throw new ArgumentException("The list of inputs to vary cannot be empty");
            }
            InitializeComponent();
            this.UserPrompt.Text = title;
            Results = new List<InputNodeChecked>();
            foreach (var i in inputs)
            {
                Results.Add(new InputNodeChecked(i));
            }
            // ItemsSource is the Results list itself, so Button_Click inspects the same item
            // objects that the list displays.
            InputList.ItemsSource = Results;
        }

        public List<InputNodeChecked> Results { get; set; }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // With no item ticked, the dialog shows a prompt and stays open instead of returning
            // true.
            if(!Results.Where(x=>x.IsChecked).Any())
            {
                MessageBox.Show("You must pick at least one input.");
                return;
            }
            DialogResult = true;
            Hide();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Hide();
        }
    }
}
