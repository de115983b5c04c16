// Stand-in for SolidWorks.Interop.swpublished (the interfaces SolidWorks calls on add-ins): only
// ISwAddin, which the add-in (005_TalteVan) implements.
namespace SolidWorks.Interop.swpublished
{
    public interface ISwAddin
    {
        bool ConnectToSW(object ThisSW, int Cookie);
        bool DisconnectFromSW();
    }
}
