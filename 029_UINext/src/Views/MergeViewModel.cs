using System.Collections.Generic;
using System.Linq;
using GalaSoft.MvvmLight;
using FenbeRo;
using UINext.Helpers;
using UINext.ViewModels;

namespace UINext.Views
{
    /// <summary>
    /// The choices of the merge dialog (MergeImportWindow) when a component is imported into a
    /// model: each item of the component (its inputs, outputs and other calculations) merges
    /// onto an existing item of the model or is added as a new one. An item starts matched to
    /// the existing item of its own name, else to the first item found with its name or
    /// description; the component's inputs start as inputs.
    /// </summary>
    public class MergeViewModel : ViewModelBase
    {
        public MergeViewModel(
            IProject masterModel,
            Dictionary<IEquationNode, List<IEquationNode>> inputs,
            Dictionary<IEquationNode, List<IEquationNode>> outputs,
            Dictionary<IEquationNode, List<IEquationNode>> otherCalcs,
            string fileName,
            List<string> alternativeMatches)
        {
            Validator.Validate(masterModel, nameof(masterModel));
            MasterModel = masterModel;
            FileName = fileName;
            var alternatives = alternativeMatches ?? new List<string>();
            Inputs = Items(inputs, alternatives, true);
            Outputs = Items(outputs, alternatives, null);
            OtherCalculations = Items(otherCalcs, alternatives, null);
        }

        public IProject MasterModel { get; }

        public string FileName { get; }

        public List<MergingNodeViewModel> Inputs { get; }

        public List<MergingNodeViewModel> Outputs { get; }

        public List<MergingNodeViewModel> OtherCalculations { get; }

        private IEnumerable<MergingNodeViewModel> All => Inputs.Concat(Outputs).Concat(OtherCalculations);

        /// <summary>
        /// The items that merge onto an existing item: the existing name with the item's own.
        /// </summary>
        public List<NameTuple> ItemsToBeMerged()
        {
            return All.Where(i => i.MatchedName.Length > 0).Select(i => new NameTuple(i.MatchedName, i.Name)).ToList();
        }

        /// <summary>
        /// The items added as new ones.
        /// </summary>
        public List<IEquationNode> UnmatchedNodes()
        {
            return All.Where(i => i.MatchedName.Length == 0).Select(i => i.EqnViewModel.Model).ToList();
        }

        private List<MergingNodeViewModel> Items(Dictionary<IEquationNode, List<IEquationNode>> matches, List<string> alternatives, bool? isInput)
        {
            var items = new List<MergingNodeViewModel>();
            if (matches == null) return items;
            foreach (var pair in matches)
            {
                var found = (pair.Value ?? new List<IEquationNode>()).Select(n => n.Name).ToList();
                var matched = found.FirstOrDefault(n => n == pair.Key.Name) ?? found.FirstOrDefault();
                items.Add(new MergingNodeViewModel(pair.Key, found.Concat(alternatives).Distinct(), matched, isInput, this));
            }
            return items;
        }
    }
}
