/*
 * Dialog for picking a node meaning: a view model built from the supplied meaning tree feeds the
 * tree, one button closes with DialogResult true and the other with false, and SelectedMeaning
 * then yields either the typed custom meaning or the tree's selection.
 */
using Syncfusion.UI.Xaml.TreeView;
using System.Windows;
using System.Windows.Controls;
using FenbeRo;
using UINext.ViewModels;
using System;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for ChooseDescription.xaml
    /// </summary>
    public partial class ChooseDescription : Window
    {
        public INodeMeaning SelectedMeaning
        {
            get
            {
                var customDesc = CustomMeaning.Text;
                // Any non-empty custom text, even whitespace only, wins over the tree selection
                // and goes to the factory; a tree item that is not an INodeMeaning gives null.
                return string.IsNullOrEmpty(customDesc) ? MeaningsTree.SelectedItem  as INodeMeaning : makeCustomMeaning(customDesc);
            }
        }

	    private readonly Func<string,INodeMeaning> makeCustomMeaning;
		
        public ChooseDescription(INodeMeaning meaningTree, Func<string,INodeMeaning> makeCustomMeaning)
        {
            InitializeComponent();
            var viewModel = new MeaningViewModel(meaningTree);
            DataContext = viewModel;
            this.makeCustomMeaning = makeCustomMeaning;
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
            this.Close();
        }

        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
            this.Close();
        }
    }
}
