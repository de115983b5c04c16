using FenbeRo;
using Newtonsoft.Json;
using System;
using System.Linq;

namespace Amy
{
    //this is an event argument - it goes along with the event, so there's a control who triggers it, but
    //where we are (eg the Excel UI or someone using it from scratch) or a component from a component library
    //we don't rightly care
    public class UploadFileOrProjectEventArgs : EventArgs
    {
        /// <summary>
        /// Carries the uploaded text to whatever handles the event.
        /// </summary>
        public string Text { get; set; }

    }



}
