/*
 * Models a named external link with a type tag and a target Uri that can be opened in the system's
 * default handler. DisplayName and LinkSource change through the inherited Set call, which
 * receives a callback that assigns its argument straight to the backing field. linkType is
 * assigned directly, without Set. Constructors fill the fields directly, and the copy constructor
 * rebuilds the Uri from the prototype's original text.
 */
using ModelMaker;
using System;
using System.Diagnostics;

namespace ExternalLinks
{
    public enum ExternalLinkType
    {
        Unknown = 0, DropBox, Trello, Other
    } // end enum ExternalLinkType

    public interface IExternalDataLink : System.ComponentModel.INotifyPropertyChanged
    {
        string DisplayName { get; set;  }
        void OpenLink();
        Uri LinkSource { get; set; }
        ExternalLinkType linkType { get;  }
    } // end interface IExternalDataLink

    [Serializable]
    public class ExternalLink : UndoableObject, IExternalDataLink
    {
        private string _displayName = "";
        private Uri _linkSource = null;
        private ExternalLinkType _linkType = ExternalLinkType.Unknown;


        public string DisplayName
        {
            get => _displayName;
            // The callback restores the field without calling Set again.
            set => Set("DisplayName", ref _displayName, value, UndoRedoDisplayName);
        }

        private void UndoRedoDisplayName(string state) { _displayName = state;  }

        public Uri LinkSource
        {
            get => _linkSource;
            set => Set("LinkSource", ref _linkSource, value, UndoRedoLinkSource);
        }

        private void UndoRedoLinkSource(Uri state) { _linkSource = state;  }

        public ExternalLinkType linkType { get => _linkType; set => _linkType = value; }

        public ExternalLink() {  }

        public ExternalLink(ExternalLinkType linkType = ExternalLinkType.Unknown) 
        {
            _linkType = linkType;
        } // end constructor

        public ExternalLink(ExternalLinkType linkType, Uri linkURI, string nameToDisplay)
        {
            _linkType = linkType;
            _linkSource = linkURI;
            _displayName = nameToDisplay;
        } // end constructor

        /// <summary>
        /// Requires prototype.LinkSource to be non-null.
        /// </summary>
        public ExternalLink(ExternalLink prototype) : this(prototype.linkType, new Uri(prototype.LinkSource.OriginalString), prototype.DisplayName) {  }

        public void OpenLink() 
		{
			// A null or relative LinkSource throws here, since AbsoluteUri needs an absolute Uri.
			Process.Start(_linkSource.AbsoluteUri);
		}

    } // end class ExternalLink
}
