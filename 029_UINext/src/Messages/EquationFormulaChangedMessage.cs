using System;
using FenbeRo;
using GalaSoft.MvvmLight.Messaging;

namespace UINext.Messages
{
    /// <summary>
    /// Sent over the MVVM Light messenger when the formula of an equation node has been changed.
    /// Timestamp is taken when the message is made, so a receiver can skip changes that an
    /// earlier refresh already shows.
    /// </summary>
    public class EquationFormulaChangedMessage : MessageBase
    {
        public EquationFormulaChangedMessage(object sender, string newFormula, string oldFormula, IEquationNode node)
            : base(sender, node)
        {
            NewFormula = newFormula;
            OldFormula = oldFormula;
            Node = node;
            Timestamp = DateTimeOffset.Now;
        }

        public string NewFormula { get; }

        public string OldFormula { get; }

        public IEquationNode Node { get; }

        public DateTimeOffset Timestamp { get; }
    }
}
