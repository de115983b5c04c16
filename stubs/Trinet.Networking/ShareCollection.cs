// Stand-in for Trinet.Networking (ShareCollection, Share). The real library asks Windows (NetShareEnum) for a
// server's shared folders. Here a server's shares are the folders found under its UNC root (\\server), where
// the file system can list it; a server that cannot be listed has no shares.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace Trinet.Networking
{
    public class Share
    {
        public Share(string server, string netName, string path)
        {
            Server = server;
            NetName = netName;
            Path = path;
        }

        public string Server { get; }
        public string NetName { get; }
        public string Path { get; }

        /// <summary>The share's folder, by its UNC name.</summary>
        public DirectoryInfo Root => new DirectoryInfo(Path);

        public override string ToString() => Path;
    }

    public class ShareCollection : IEnumerable<Share>
    {
        private readonly List<Share> _shares = new List<Share>();

        public string Server { get; }

        private ShareCollection(string server)
        {
            Server = server;
        }

        public int Count => _shares.Count;

        public static ShareCollection GetShares(string server)
        {
            var name = (server ?? string.Empty).TrimStart('\\');
            var shares = new ShareCollection(name);
            if (name.Length == 0)
                return shares;
            var root = @"\\" + name;
            try
            {
                foreach (var dir in Directory.GetDirectories(root))
                    shares._shares.Add(new Share(name, System.IO.Path.GetFileName(dir), dir));
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException || e is ArgumentException || e is NotSupportedException)
            {
            }
            return shares;
        }

        public IEnumerator<Share> GetEnumerator() => _shares.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
