/*
 * Settings model for the sheet renaming tool: a list of hidden column names that starts empty,
 * handled by DefaultSettings with the file name given to the constructor.
 */
using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools.Tools.RenameSheetSet
{
    public class RenameSheetSettingsModel
    {
        public System.Collections.Generic.List<string> HiddenColumns;
        public RenameSheetSettingsModel()
        {
            HiddenColumns = new System.Collections.Generic.List<string>();
        }
    }

    public class RenameSheetSettings : DefaultSettings<RenameSheetSettingsModel>
    {
        public RenameSheetSettings(string FileName) : base(FileName)
        {
        }
    }
}
