using System.Runtime.CompilerServices;

// The tests drive Program, CliRunner and the registrar as the program itself joins them.
[assembly: InternalsVisibleTo("BrateLix.Tests")]
