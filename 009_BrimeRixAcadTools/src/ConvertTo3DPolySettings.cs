/*
 * Holds the command's defaults, a mid-ordinate distance of 0.01 and an erase answer of "No", and
 * binds them to DefaultSettings under a given file name, optionally with a dictionary key.
 */
namespace BrimeRix.Acad.Tools
{
    using BrimeRix.ACADLib;

    public class ConvertTo3DPolyDefaults
    {
        public double MidOrdinateDist;

        public string EraseObject;

        public ConvertTo3DPolyDefaults()
        {
            MidOrdinateDist = 0.01;
            EraseObject = "No";
        }
    }

    public class ConvertTo3DPolySettings : DefaultSettings<ConvertTo3DPolyDefaults>
    {
        public ConvertTo3DPolySettings(string FileName) : base(FileName)
        {
        }

        public ConvertTo3DPolySettings(string FileName, string DctKey) : base(FileName, DctKey, true)
        {
        }

        
    }
}
