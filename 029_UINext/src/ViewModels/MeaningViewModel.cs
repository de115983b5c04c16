/*
 * Wraps one required meaning root in a single-item observable collection, so a view that expects a
 * list of roots can show it; a null root throws at construction.
 */
using System;
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight;
using FenbeRo;

namespace UINext.ViewModels
{
    public class MeaningViewModel : ViewModelBase
    {
        public ObservableCollection<INodeMeaning> MeaningRoot { get; private set; }

        public MeaningViewModel(INodeMeaning meaningRoot)
        {
            if (meaningRoot == null)
            {
                throw new ArgumentNullException("meaningRoot");
            }

            MeaningRoot = new ObservableCollection<INodeMeaning>();

            MeaningRoot.Add(meaningRoot);
        }
    }
}
