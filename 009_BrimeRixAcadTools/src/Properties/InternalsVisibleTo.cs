using System.Runtime.CompilerServices;

// The tests start the commands' classes (Align, TotalLength) the way MyCommands does.
[assembly: InternalsVisibleTo("BrimeRixAcadTools.Tests")]
