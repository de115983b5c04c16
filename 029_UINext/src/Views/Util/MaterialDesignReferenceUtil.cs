/*
 * Constructs a Material Design Card and a Hue, then discards both; nothing is returned or stored.
 */
using MaterialDesignColors;
using MaterialDesignThemes.Wpf;
using System.Windows.Media;

namespace UINext.Views.Util
{
    public static class MaterialDesignReferenceUtil
    {
        public static void InitializeMaterialDesign()
        {
            var card = new Card();
            var hue = new Hue("Dummy", Colors.Black, Colors.White);
        }
    }
}
