// Stand-in for ServerEnumerator.ServerEnum, which lists the network resources Windows knows (WNetOpenEnum/WNetEnumResource
// in mpr.dll) as UNC names. There is no WNet here: the connected resources (RESOURCE_CONNECTED) are the network file
// systems this machine has mounted (/proc/mounts: cifs/smb shares as //server/share, NFS as server:/path), named
// \\server\share; any other scope, or a machine without /proc/mounts, lists nothing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ServerEnumerator
{
    public enum ResourceScope
    {
        RESOURCE_CONNECTED = 1,
        RESOURCE_GLOBALNET,
        RESOURCE_REMEMBERED,
        RESOURCE_RECENT,
        RESOURCE_CONTEXT
    }

    public enum ResourceType
    {
        RESOURCETYPE_ANY,
        RESOURCETYPE_DISK,
        RESOURCETYPE_PRINT,
        RESOURCETYPE_RESERVED
    }

    public enum ResourceUsage
    {
        RESOURCEUSAGE_CONNECTABLE = 0x00000001,
        RESOURCEUSAGE_CONTAINER = 0x00000002,
        RESOURCEUSAGE_NOLOCALDEVICE = 0x00000004,
        RESOURCEUSAGE_SIBLING = 0x00000008,
        RESOURCEUSAGE_ATTACHED = 0x00000010,
        RESOURCEUSAGE_ALL = RESOURCEUSAGE_CONNECTABLE | RESOURCEUSAGE_CONTAINER | RESOURCEUSAGE_ATTACHED
    }

    public enum ResourceDisplayType
    {
        RESOURCEDISPLAYTYPE_GENERIC,
        RESOURCEDISPLAYTYPE_DOMAIN,
        RESOURCEDISPLAYTYPE_SERVER,
        RESOURCEDISPLAYTYPE_SHARE,
        RESOURCEDISPLAYTYPE_FILE,
        RESOURCEDISPLAYTYPE_GROUP,
        RESOURCEDISPLAYTYPE_NETWORK,
        RESOURCEDISPLAYTYPE_ROOT,
        RESOURCEDISPLAYTYPE_SHAREADMIN,
        RESOURCEDISPLAYTYPE_DIRECTORY,
        RESOURCEDISPLAYTYPE_TREE,
        RESOURCEDISPLAYTYPE_NDSCONTAINER
    }

    public class ServerEnum : IEnumerable
    {
        private const string MountTable = "/proc/mounts";
        private static readonly string[] NetworkFileSystems = { "cifs", "smb3", "smbfs", "nfs", "nfs4" };

        private readonly List<string> _names = new List<string>();

        /// <summary>
        /// usage and displayType are ignored here, and type only matters when it is
        /// RESOURCETYPE_PRINT, while WNetOpenEnum takes the usage as a filter on what it returns.
        /// </summary>
        public ServerEnum(ResourceScope scope, ResourceType type, ResourceUsage usage, ResourceDisplayType displayType)
        {
            if (scope != ResourceScope.RESOURCE_CONNECTED || type == ResourceType.RESOURCETYPE_PRINT || !File.Exists(MountTable))
                return;
            foreach (var line in File.ReadAllLines(MountTable))
            {
                var fields = line.Split(' ');
                if (fields.Length < 3 || !NetworkFileSystems.Contains(fields[2]))
                    continue;
                var name = UncName(fields[0].Replace("\\040", " "));
                if (name != null && !_names.Contains(name, StringComparer.OrdinalIgnoreCase))
                    _names.Add(name);
            }
        }

        /// <summary>//server/share or server:/path as \\server\share.</summary>
        private static string UncName(string device)
        {
            string server, path;
            if (device.StartsWith("//"))
            {
                var rest = device.Substring(2);
                var slash = rest.IndexOf('/');
                server = slash < 0 ? rest : rest.Substring(0, slash);
                path = slash < 0 ? string.Empty : rest.Substring(slash + 1);
            }
            else
            {
                var colon = device.IndexOf(':');
                if (colon <= 0)
                    return null;
                server = device.Substring(0, colon);
                path = device.Substring(colon + 1).TrimStart('/');
            }
            return server.Length == 0 ? null : @"\\" + server + (path.Length > 0 ? @"\" + path.Replace('/', '\\') : string.Empty);
        }

        public IEnumerator GetEnumerator() => _names.GetEnumerator();
    }
}
