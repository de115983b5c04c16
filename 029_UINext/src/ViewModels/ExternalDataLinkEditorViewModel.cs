/*
 * Presents one equation node's external data links to an editor view. The node's link collection
 * is mirrored into a collection of link view models, built by CreateViewModel and mapped back by
 * GetModelFromViewModel. Every change to that mirror re-raises HasExternalLinks. Selection reads
 * and writes straight through to the node, and visibility is fixed at visible.
 */
using GalaSoft.MvvmLight;
using FenbeRo;
using System;
using System.Windows;
using UINext.Collections;
using UINext.Services;

namespace UINext.ViewModels
{
    public class ExternalDataLinkEditorViewModel : NodeViewModel
    {
        IEquationNode Model;
        public override INode Node { get { return Model; } }

        public override GroupNodeViewModel UltimateParentGroup
        {
            get { throw new NotImplementedException(); }
        }

        ViewModelCollection<ExternalDataLinkViewModel, ExternalLinks.IExternalDataLink> links;

        public override bool Selected
        {
            get { return Model.Selected; }
            set { Model.Selected = value; }
        }

        public bool HasExternalLinks
        {
            get { return links.Count > 0; }
        }

        public override Visibility Visibility
        {
            get { return Visibility.Visible; }
            // Visibility cannot be changed; any assignment throws InvalidOperationException.
            set { throw new InvalidOperationException(); }
        }

        public ExternalDataLinkEditorViewModel(IEquationNode model)
        {
            Model = model;
            // The node's ExternalLinks must be an ObservableCollection at run time, or this cast
            // throws InvalidCastException.
            links = new ViewModelCollection<ExternalDataLinkViewModel, ExternalLinks.IExternalDataLink>(
                (System.Collections.ObjectModel.ObservableCollection<ExternalLinks.IExternalDataLink>)model.ExternalLinks,
                CreateViewModel,
                GetModelFromViewModel);
            links.CollectionChanged += Links_CollectionChanged;
        }

        private void Links_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            RaisePropertyChanged(nameof(HasExternalLinks));
        }

        private ExternalDataLinkViewModel CreateViewModel(ExternalLinks.IExternalDataLink model)
        {
            return new ExternalDataLinkViewModel(model);
        }

        private ExternalLinks.IExternalDataLink GetModelFromViewModel(ExternalDataLinkViewModel viewModel)
        {
            return viewModel.Model;
        }

        public override ViewModelBase TryFindViewModel(object model)
        {
            throw new NotImplementedException();
        }
    }

}
