// Stand-in for Shell32 (the Windows Shell's COM objects Shell, Folder, FolderItem, ShellLinkObject), as 010
// uses it to resolve a shortcut: Shell.NameSpace(folder).ParseName(file), then the link's target Path.
// There is no COM here: the folder is read from the file system and a .lnk file is read by its published
// binary layout (a header, an optional item-ID list, then the link info with the target's base path and suffix,
// or the relative path among the strings that follow).
using System;
using System.IO;
using System.Text;

namespace Shell32
{
    public class Shell
    {
        /// <summary>The folder at the path, or null where there is none.</summary>
        public Folder NameSpace(object dir)
        {
            var path = dir as string ?? dir?.ToString();
            return !string.IsNullOrEmpty(path) && Directory.Exists(path) ? new Folder(path) : null;
        }
    }

    public class Folder
    {
        internal Folder(string path)
        {
            Self = path;
        }

        public string Self { get; }

        /// <summary>The item of that name in the folder, or null where there is none.</summary>
        public FolderItem ParseName(string name)
        {
            var path = Path.Combine(Self, name);
            return File.Exists(path) || Directory.Exists(path) ? new FolderItem(path) : null;
        }
    }

    public class FolderItem
    {
        internal FolderItem(string path)
        {
            Path = path;
        }

        public string Path { get; }

        public string Name => System.IO.Path.GetFileName(Path);

        public bool IsFolder => Directory.Exists(Path);

        public bool IsLink => File.Exists(Path) && string.Equals(System.IO.Path.GetExtension(Path), ".lnk", StringComparison.OrdinalIgnoreCase);

        /// <summary>The shortcut this item is; only a link has one.</summary>
        public object GetLink => IsLink ? new ShellLinkObject(Path) : throw new InvalidOperationException(Path + " is not a shortcut.");
    }

    public class ShellLinkObject
    {
        private const int HeaderSize = 0x4C;
        private const uint HasLinkTargetIdList = 0x1, HasLinkInfo = 0x2, HasName = 0x4, HasRelativePath = 0x8, IsUnicode = 0x80;
        private const uint VolumeIdAndLocalBasePath = 0x1, CommonNetworkRelativeLinkAndPathSuffix = 0x2;

        internal ShellLinkObject(string linkFile)
        {
            Path = ReadTarget(linkFile);
        }

        /// <summary>The target the shortcut points at.</summary>
        public string Path { get; }

        private static string ReadTarget(string linkFile)
        {
            var data = File.ReadAllBytes(linkFile);
            if (data.Length < HeaderSize || BitConverter.ToUInt32(data, 0) != HeaderSize)
                throw new InvalidDataException(linkFile + " is not a shortcut file.");
            var flags = BitConverter.ToUInt32(data, 0x14);
            var pos = HeaderSize;
            if ((flags & HasLinkTargetIdList) != 0)
                pos += 2 + BitConverter.ToUInt16(data, pos);
            if ((flags & HasLinkInfo) != 0)
            {
                var info = pos;
                var infoSize = BitConverter.ToInt32(data, info);
                var infoFlags = BitConverter.ToUInt32(data, info + 8);
                var suffix = ReadAnsi(data, info + BitConverter.ToInt32(data, info + 24));
                if ((infoFlags & VolumeIdAndLocalBasePath) != 0)
                    return ReadAnsi(data, info + BitConverter.ToInt32(data, info + 16)) + suffix;
                if ((infoFlags & CommonNetworkRelativeLinkAndPathSuffix) != 0)
                {
                    var network = info + BitConverter.ToInt32(data, info + 20);
                    var netName = ReadAnsi(data, network + BitConverter.ToInt32(data, network + 8));
                    return suffix.Length > 0 ? netName + "\\" + suffix : netName;
                }
                pos += infoSize;
            }
            var unicode = (flags & IsUnicode) != 0;
            if ((flags & HasName) != 0)
                ReadCountedString(data, ref pos, unicode);
            if ((flags & HasRelativePath) != 0)
            {
                var relative = ReadCountedString(data, ref pos, unicode);
                return System.IO.Path.GetFullPath(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(linkFile), relative.Replace('\\', System.IO.Path.DirectorySeparatorChar)));
            }
            throw new InvalidDataException(linkFile + " names no target path.");
        }

        private static string ReadAnsi(byte[] data, int offset)
        {
            var end = offset;
            while (end < data.Length && data[end] != 0)
                end++;
            return Encoding.Default.GetString(data, offset, end - offset);
        }

        private static string ReadCountedString(byte[] data, ref int pos, bool unicode)
        {
            int count = BitConverter.ToUInt16(data, pos);
            pos += 2;
            var bytes = unicode ? count * 2 : count;
            var text = unicode ? Encoding.Unicode.GetString(data, pos, bytes) : Encoding.Default.GetString(data, pos, bytes);
            pos += bytes;
            return text;
        }
    }
}
