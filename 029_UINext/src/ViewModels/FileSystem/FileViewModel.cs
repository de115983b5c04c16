using System.IO;
using GalaSoft.MvvmLight;

namespace UINext.ViewModels.FileSystem
{
    /// <summary>
    /// One file of the list in the component import window.
    /// </summary>
    public class FileViewModel : ViewModelBase
    {
        public FileViewModel(string filePath)
        {
            Model = new FileInfo(filePath);
        }

        public FileInfo Model { get; }

        public string FullName => Model.FullName;

        public string Name => Model.Name;

        public override string ToString() => "FileViewModel '" + Model.Name + "'";
    }
}
