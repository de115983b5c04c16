/*
 * Builds the suggestion menu for an equation node from component library items. Each item supplies
 * its click command through RunOnClick against the node's project, and its friendly name and
 * description are used for the entry. Every update clears the earlier entries first.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight;
using FenbeRo;

namespace UINext.ViewModels
{
    public class EquationNodeSuggestMenuViewModel : ViewModelBase, IDisposable
    {
        public EquationNodeViewModel NodeViewModel { get; private set; }
        public ObservableCollection<MenuItemViewModel> SuggestionMenuItems { get; private set; }

        public EquationNodeSuggestMenuViewModel(EquationNodeViewModel nodeViewModel)
        {
            NodeViewModel = nodeViewModel;
            SuggestionMenuItems = new ObservableCollection<MenuItemViewModel>();
        }

        public void UpdateSuggestions(IEnumerable<IComponentLibraryItem> suggestionItems)
        {
            SuggestionMenuItems.Clear();
            var parent = NodeViewModel.Model.Parent;
            foreach (var suggestionItem in suggestionItems)
            {
                // RunOnClick is called while the menu is built, so each entry holds a command that
                // was made for the current project.
                var suggestCmd = suggestionItem.RunOnClick(NodeViewModel.Project);
                var menuItem = new MenuItemViewModel(suggestionItem.FriendlyName, suggestCmd, suggestionItem.Description, false, suggestionItem);
                SuggestionMenuItems.Add(menuItem);
            }
        }

        public void Dispose()
        {
            // Dispose clears the entries, releases the collection and then disposes the node view
            // model.
            SuggestionMenuItems.Clear();
            SuggestionMenuItems = null;
            NodeViewModel?.Dispose();
        }
    }
}
