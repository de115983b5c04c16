using System.Collections.Generic;
using GalaSoft.MvvmLight;
using FenbeRo;
using UINext.ViewModels;

namespace UINext.Views
{
    /// <summary>
    /// One item of a component being merged into a model (MergeImportWindow): the existing item
    /// it merges onto (MatchedName; empty to add it as a new item) and, for the component's
    /// inputs, whether it stays an input (UserSaysIsInput).
    /// </summary>
    public class MergingNodeViewModel : ViewModelBase
    {
        private string _matchedName;
        private bool? _userSaysIsInput;

        public MergingNodeViewModel(IEquationNode node, IEnumerable<string> candidateNames, string matchedName, bool? userSaysIsInput, ViewModelBase parent)
        {
            EqnViewModel = new EquationNodeViewModel(node, parent);
            CandidateNames = new List<string> { "" };
            CandidateNames.AddRange(candidateNames);
            _matchedName = matchedName ?? "";
            _userSaysIsInput = userSaysIsInput;
        }

        public EquationNodeViewModel EqnViewModel { get; }

        public string Name => EqnViewModel.Model.Name;

        /// <summary>
        /// The names the item may merge onto; the first, empty, adds it as a new item.
        /// </summary>
        public List<string> CandidateNames { get; }

        public string MatchedName
        {
            get { return _matchedName; }
            set { Set(ref _matchedName, value ?? ""); }
        }

        public bool? UserSaysIsInput
        {
            get { return _userSaysIsInput; }
            set { Set(ref _userSaysIsInput, value); }
        }
    }
}
