using UINext.Compatibility;

namespace ModelMaker
{
    public partial class MainScreen
    {
        /// <summary>
        /// The window is closing: the model is closed with the save prompt (which may cancel it
        /// unless ForceClose), without closing the window again.
        /// </summary>
        bool IMainScreenProxy.CloseCore(bool ForceClose, bool CreateRecoveryFileOnQuit)
        {
            return CloseCore(true, false, !ForceClose);
        }
    }
}
