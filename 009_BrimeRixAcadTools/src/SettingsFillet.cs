/*
 * Ties Poly3dFilletSettings to the generic DefaultSettings base and passes the file name on; the
 * two-argument form also passes a key and a fixed true flag.
 */
using BrimeRix.ACADLib;
using System.Windows;
using System.Windows.Forms;

namespace BrimeRix.Acad.Tools
{
    public class SettingsFillet : DefaultSettings<Poly3dFilletSettings> {

        public SettingsFillet(string FileName) : base(FileName)
        {
        }

        // this constructor is for user based settings
        public SettingsFillet(string FileName, string DctKey) : base(FileName, DctKey, true)
        {
        }
    }

}
