using System.Runtime.CompilerServices;

// The tests run the workbook pre-checks and the one-line balance detector, which are internal.
[assembly: InternalsVisibleTo("SumETCParser.Tests")]
