using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace UINext.ViewModels.FileSystem
{
    /// <summary>
    /// A drive shown as a root of the folder tree: the folder at the drive's root.
    /// </summary>
    public class DriveViewModel : DirectoryViewModel
    {
        public DriveViewModel(DriveInfo drive)
            : base(drive.RootDirectory)
        {
            Drive = drive;
        }

        public DriveInfo Drive { get; }

        /// <summary>
        /// The drives that are ready (a card reader without a card is left out).
        /// </summary>
        public static IList<DriveViewModel> EnumerateDrives()
        {
            return DriveInfo.GetDrives().Where(d => d.IsReady).Select(d => new DriveViewModel(d)).ToList();
        }

        public override string ToString() => "DriveViewModel '" + Drive.Name + "'";
    }
}
