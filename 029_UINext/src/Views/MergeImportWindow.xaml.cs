/*
 * Shows imported equation nodes for merging into a master project, backed by a MergeViewModel that
 * the full constructor builds and sets as DataContext. When OK is clicked, the view model's chosen
 * merge items and the nodes the user marked as inputs are copied into public properties before the
 * window closes. Cancel sets the merge list to null, so callers read these properties after
 * closing.
 */
using FenbeRo;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for MergeImportWindow.xaml
    /// </summary>
    public partial class MergeImportWindow
    {
        /// <summary>
        /// Set only by the six-argument constructor; UnmatchedItems and the OK handler both need
        /// it.
        /// </summary>
        MergeViewModel context;
        public List<NameTuple> ItemsWithDifferentNamesToBeMerged { get; private set; }
        public List<MergingNodeViewModel> ItemsWhichAreInputs { get; private set; }
        public MergeImportWindow()
        {
            InitializeComponent();
        }

       public MergeImportWindow(
            IProject masterModel, 
            Dictionary<IEquationNode, List<IEquationNode>> inputs,
            Dictionary<IEquationNode, List<IEquationNode>> outputs, 
            Dictionary<IEquationNode, List<IEquationNode>> otherCalcs, 
            string fileName,
            List<string> alternativeMatches)
        {
            this.InitializeComponent();
            this.context = new MergeViewModel(
                masterModel,
                inputs,
                outputs,
                otherCalcs,
                fileName,
                alternativeMatches);
            this.DataContext = context;
        }

        public List<IEquationNode> UnmatchedItems()
        {
            return context.UnmatchedNodes();
        }

        private void ButtonCancel_OnClick(object sender, RoutedEventArgs e)
        {
            // Null marks that no merge was confirmed.
            ItemsWithDifferentNamesToBeMerged = null;
            this.Close();
        }

        private void ButtonOK_OnClick(object sender, RoutedEventArgs e)
        {
            this.ItemsWithDifferentNamesToBeMerged = context.ItemsToBeMerged();
            // Keeps only the input nodes whose UserSaysIsInput flag equals true.
            this.ItemsWhichAreInputs = context.Inputs.Where(x => x.UserSaysIsInput==true).ToList();
            Close();
        }
    }
}
