/*
 * Carries request text to event handlers, which answer through UserOKToProceed.
 */
using System;

public class PossibleArrayEventArgs : EventArgs
{
    public PossibleArrayEventArgs(string requestText)
    {
        RequestText = requestText;
    }
    public string RequestText { get; private set; }
    public bool UserOKToProceed { get; set; }
}
