using System.Runtime.CompilerServices;

// The tests load, save and build models through the program's internal file and workbook classes.
[assembly: InternalsVisibleTo("ModelMaker.Tests")]
