/*
 * Keeps a library of copied files on disk plus a JSON index of them. Add copies files into
 * root/category/slug, then reads the whole index.json array, appends one entry and rewrites the
 * file; Search reads the same array and filters it by category and text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BrateLix.Core.Dto;
using BrateLix.Core.Tools;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Library
{
    // Local structured-asset store: files are copied into
    // <root>/<category>/<slug>/ and every entry is recorded in the
    // root's index.json (written indented).
    public sealed class LibraryStore
    {
        private const string IndexFileName = "index.json";
        private readonly string _libraryRoot;

        public LibraryStore(string libraryRoot)
        {
            _libraryRoot = libraryRoot;
        }

        /// <summary>
        /// Adding the same category and title twice reuses the folder, overwrites same-named files
        /// and appends a second index entry; nothing checks for an existing one.
        /// </summary>
        public LibraryAddResult Add(string category, string title, IList<string> files, JObject metadata)
        {
            // A title with no ASCII letters or digits gives an empty slug, so the files land
            // directly in the category folder.
            var slug = Slugify(title);
            var entryDir = Path.Combine(Path.Combine(_libraryRoot, category), slug);
            // Checked before the folder is created, so a category that resolves above the root,
            // such as "../other", throws instead of creating directories outside it.
            EnsureInsideRoot(entryDir, category);
            Directory.CreateDirectory(entryDir);
            foreach (var sourcePath in files)
            {
                // Files are checked one at a time, so a missing later file throws after earlier
                // ones were already copied and before the index is touched.
                if (!File.Exists(sourcePath))
                {
                    throw new ToolArgumentException("File not found: " + sourcePath);
                }
                var copied = Path.Combine(entryDir, Path.GetFileName(sourcePath));
                File.Copy(sourcePath, copied, overwrite: true);
            }
            var index = ReadIndex();
            var entry = new JObject();
            entry["category"] = category;
            entry["title"] = title;
            // The stored path is the combined string, not a full path, so it is relative whenever
            // the root is.
            entry["path"] = entryDir;
            entry["metadata"] = metadata != null ? (JObject)metadata.DeepClone() : new JObject();
            index.Add(entry);
            WriteIndex(index);

            var result = new LibraryAddResult();
            result.Category = category;
            result.Title = title;
            result.Path = entryDir;
            return result;
        }

        /// <summary>
        /// A null or empty category or query disables that filter, so Search(null, null) returns
        /// every object entry; results keep index order.
        /// </summary>
        public LibrarySearchResult Search(string category, string query)
        {
            var index = ReadIndex();
            var result = new LibrarySearchResult();
            foreach (var node in index)
            {
                var entry = node as JObject;
                if (entry == null)
                {
                    continue;
                }
                var entryCategory = (string)entry["category"];
                var title = (string)entry["title"];
                var entryPath = (string)entry["path"];
                var metadata = entry["metadata"] as JObject;
                if (!string.IsNullOrEmpty(category) && !string.Equals(entryCategory, category, StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }
                if (!string.IsNullOrEmpty(query) && !Matches(title, metadata, query))
                {
                    continue;
                }

                var metadataDict = new Dictionary<string, string>();
                if (metadata != null)
                {
                    foreach (var property in metadata.Properties())
                    {
                        metadataDict[property.Name] = property.Value != null ? property.Value.ToString() : null;
                    }
                }

                var dto = new LibraryEntryDto();
                dto.Category = entryCategory;
                dto.Title = title;
                dto.Path = entryPath;
                dto.Metadata = metadataDict;
                result.Results.Add(dto);
            }
            return result;
        }

        /// <summary>
        /// Both paths are made absolute and stripped of trailing separators, then compared ignoring
        /// case; the entry passes only if it equals the root or starts with root plus a separator,
        /// so a sibling "lib2" does not pass for root "lib".
        /// </summary>
        private void EnsureInsideRoot(string entryDir, string category)
        {
            var rootFull = Path.GetFullPath(string.IsNullOrEmpty(_libraryRoot) ? "." : _libraryRoot)
                .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            var entryFull = Path.GetFullPath(string.IsNullOrEmpty(entryDir) ? "." : entryDir)
                .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            if (!string.Equals(entryFull, rootFull, StringComparison.OrdinalIgnoreCase)
                && !entryFull.StartsWith(rootFull + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
            {
                throw new ToolArgumentException("Invalid category: " + category);
            }
        }

        /// <summary>
        /// A match is a case-insensitive substring of the title or of any top-level metadata
        /// value's text; property names are not searched.
        /// </summary>
        private static bool Matches(string title, JObject metadata, string query)
        {
            if (title != null && title.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return true;
            }
            if (metadata != null)
            {
                foreach (var property in metadata.Properties())
                {
                    var value = property.Value != null ? property.Value.ToString() : null;
                    if (value != null && value.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// A missing or blank file reads as an empty array; any other content must parse as a JSON
        /// array or JArray.Parse throws.
        /// </summary>
        private JArray ReadIndex()
        {
            var indexPath = Path.Combine(_libraryRoot, IndexFileName);
            if (!File.Exists(indexPath))
            {
                return new JArray();
            }
            var text = File.ReadAllText(indexPath);
            if (string.IsNullOrWhiteSpace(text))
            {
                return new JArray();
            }
            return JArray.Parse(text);
        }

        private void WriteIndex(JArray index)
        {
            Directory.CreateDirectory(_libraryRoot);
            File.WriteAllText(Path.Combine(_libraryRoot, IndexFileName), index.ToString(Newtonsoft.Json.Formatting.Indented));
        }

        /// <summary>
        /// Example: "Solar PV — v2!" is lowered, each run of non-[a-z0-9] characters becomes one
        /// hyphen giving "solar-pv-v2-", and trimming leaves "solar-pv-v2"; non-ASCII letters count
        /// as separators.
        /// </summary>
        private static string Slugify(string title)
        {
            var normalized = (title ?? string.Empty).ToLowerInvariant();
            var separatorRun = System.Text.RegularExpressions.Regex.Replace(normalized, "[^a-z0-9]+", "-");
            return separatorRun.Trim('-');
        }
    }
}
