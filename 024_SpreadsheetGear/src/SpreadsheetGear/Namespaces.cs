// The namespaces SpreadsheetGear.Collections, .Editing and .Formatting are imported by 010
// (NativeTranslator.cs) and 029 (PreviewPane.xaml.cs), which use no type of them: each holds only
// this marker, so that the imports resolve.
namespace SpreadsheetGear.Collections
{
	internal static class NamespaceMarker
	{
	}
}

namespace SpreadsheetGear.Editing
{
	internal static class NamespaceMarker
	{
	}
}

namespace SpreadsheetGear.Formatting
{
	internal static class NamespaceMarker
	{
	}
}
