/*
 * Drives an editor for the external links attached to equation nodes. Nodes is the default view of
 * the project's node collection, filtered to equation nodes. The selected node is the target of
 * the add, remove and clear commands, each run between a named PushComposite and PopComposite on
 * the undo manager. The open command acts on the selected link and is enabled only when that
 * link's address is well formed.
 */
using ExternalLinks;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using System;
using System.ComponentModel;
using System.Windows.Data;

namespace UINext.ViewModels
{
    public class ExternalLinksEditorViewModel : ViewModelBase
    {
        public IProject Model { get; }
        public ICollectionView Nodes { get; }

        IEquationNode selectedEquatioNode;
        public IEquationNode SelectedEquationNode
        {
            get => selectedEquatioNode;
            set => Set(nameof(SelectedEquationNode), ref selectedEquatioNode, value);
        }

        IExternalDataLink selectedExternalLink;
        public IExternalDataLink SelectedExternalLink
        {
            get => selectedExternalLink;
            set => Set(nameof(SelectedExternalLink), ref selectedExternalLink, value);
        }

        public RelayCommand AddNewExternalLinkCommand { get; set; }
        public RelayCommand<IExternalDataLink> RemoveExternalLinkCommand { get; set; }
        public RelayCommand ClearExternalLinksCommand { get; set; }
        public RelayCommand OpenExternalLinkCommand { get; set; }

        public ExternalLinksEditorViewModel(IProject project)
        {
            Model = project;
            // GetDefaultView returns the default view shared by this collection, so the filter
            // also applies to other bindings that use the same default view.
            Nodes = CollectionViewSource.GetDefaultView(Model.Nodes);
            Nodes.Filter = o => o is IEquationNode;
            Nodes.Refresh();

            AddNewExternalLinkCommand = new RelayCommand(AddExternalLink, CanExecuteAddExternalLink);
            RemoveExternalLinkCommand = new RelayCommand<IExternalDataLink>(RemoveExternalLink);
            ClearExternalLinksCommand = new RelayCommand(ClearExternalLinks, CanExecuteClearExternalLinks);
            OpenExternalLinkCommand = new RelayCommand(OpenExternalLink, CanExecuteOpenExternalLink);
        }

        private bool CanExecuteAddExternalLink()
        {
            return SelectedEquationNode != null;
        }

        private void AddExternalLink()
        {
            // Each new link is created with the same fixed type, address and display name.
            var externalLink = new ExternalLink(ExternalLinkType.Other, new Uri(@"https://www.vendor.example"), "Vendor");
            // PushComposite and PopComposite are paired around the single edit, with the name
            // identifying the composite.
            UndoManager.Instance.PushComposite("AddExternalLink");

            SelectedEquationNode.ExternalLinks.Add(externalLink);

            UndoManager.Instance.PopComposite();
        }

        private void RemoveExternalLink(IExternalDataLink link)
        {
            // Remove has no CanExecute, so it checks the selection itself and does nothing when no
            // node is selected.
            if (SelectedEquationNode != null)
            {
                UndoManager.Instance.PushComposite("RemoveExternalLink");

                SelectedEquationNode.ExternalLinks.Remove(link);

                UndoManager.Instance.PopComposite();
            }
        }

        private bool CanExecuteClearExternalLinks()
        {
            // Clear is enabled only when a node is selected and it has at least one link.
            return SelectedEquationNode != null && SelectedEquationNode.ExternalLinks.Count > 0;
        }

        private void ClearExternalLinks()
        {
            UndoManager.Instance.PushComposite("ClearExternalLinks");

            SelectedEquationNode.ExternalLinks.Clear();

            UndoManager.Instance.PopComposite();
        }

        private bool CanExecuteOpenExternalLink()
        {
            if (SelectedExternalLink is null)
            {
                return false;
            }

            // The link needs a source whose original string passes Uri.IsWellFormedOriginalString;
            // a null source or a malformed one disables opening.
            if (!(SelectedExternalLink.LinkSource is null) &&
                SelectedExternalLink.LinkSource.IsWellFormedOriginalString())
            {
                return true;
            }

            return false;
        }

        private void OpenExternalLink()
        {
            SelectedExternalLink?.OpenLink();
        }

    }
}
