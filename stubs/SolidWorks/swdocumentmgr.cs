// Stand-in for SolidWorks.Interop.swdocumentmgr (the SolidWorks Document Manager). The add-in
// imports the namespace but calls none of its members; this type only makes the namespace exist.
namespace SolidWorks.Interop.swdocumentmgr
{
    public enum SwDmDocumentType { swDmDocumentUnknown = 0, swDmDocumentPart = 1, swDmDocumentAssembly = 2, swDmDocumentDrawing = 3 }
}
