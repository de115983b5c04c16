// The namespace DataImportExport.Telemetry is imported by 010 (DiagramValidator.TimeInputsAndUnits.cs), which uses no
// type of it (its Telemetry calls go to FenbeRo.Telemetry): it holds only this marker, so that the
// import resolves.
namespace DataImportExport.Telemetry
{
	internal static class NamespaceMarker
	{
	}
}
