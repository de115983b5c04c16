/*
 * Carries one piece of completion text to event handlers.
 */
using System;

namespace Amy
{
    public class CompletionTextEventArgs : EventArgs
    {
        public string Text { get; }

        public CompletionTextEventArgs(string res)
        {
            Text = res;
        }
    }
}
