Imports System.Runtime.CompilerServices

<Assembly: InternalsVisibleTo("TalteVan.Tests")>
