/*
 * Wraps an external data link for binding, reading and writing its display name and source address
 * straight through to the model without raising change notifications.
 */
using ExternalLinks;
using GalaSoft.MvvmLight;
using System;

namespace UINext.ViewModels
{
    public class ExternalDataLinkViewModel : ViewModelBase, IDisposable
    {
        internal IExternalDataLink Model;

        public string DisplayName 
        {
            get
            {
                return Model.DisplayName;
            }
            set
            {
                Model.DisplayName = value;
            }
        }
        

        public string Uri
        {
            get
            {
                return Model.LinkSource.ToString();
            }
            set
            {
                // The text is parsed with the Uri constructor, so text that is not an absolute
                // address throws instead of being stored.
                Model.LinkSource = new Uri(value);
            }
        }

        public ExternalDataLinkViewModel(IExternalDataLink model)
        {
            this.Model = model;
        }

        public void Dispose()
        {
            Model = null;
        }
    }
}
