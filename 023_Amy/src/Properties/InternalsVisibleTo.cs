using System.Runtime.CompilerServices;

// The tests put formulas into a model through TextConverter's and AmyFormulaWriter's internal steps,
// which the dialogs run on the UI dispatcher.
[assembly: InternalsVisibleTo("Amy.Tests")]
