using System;
using GalaSoft.MvvmLight;

namespace UINext.ViewModels.AutoCompletion
{
    /// <summary>
    /// The completion list of one edited name: ShowCompletionItems opens and closes it, and the
    /// owner fills the items when it opens (ReportLineViewModel.AutoCompletion_PropertyChanged).
    /// </summary>
    public class AutoCompletionViewModel : ViewModelBase, IDisposable
    {
        private bool _showCompletionItems;

        public AutoCompletionViewModel(object model)
        {
            Model = model;
        }

        /// <summary>
        /// The model whose name is being completed.
        /// </summary>
        public object Model { get; }

        public bool ShowCompletionItems
        {
            get { return _showCompletionItems; }
            set { Set(ref _showCompletionItems, value); }
        }

        /// <summary>
        /// Closes the list and unregisters the view model from the messenger.
        /// </summary>
        public void Dispose()
        {
            ShowCompletionItems = false;
            Cleanup();
        }
    }
}
