/*
 * Stores and finds library entries as folders on disk, one folder per category and one folder per
 * entry, named from a slug of its title. Add validates its input, copies files into the entry
 * folder and writes an entry.json holding the title and metadata. Search walks the same layout in
 * case-insensitive name order and reads each entry.json back. Both resolve the category through
 * EnsureCategoryInsideLibrary, so a category can never point outside the library root.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Dto;
using BrateLix.Core.Tools;

namespace BrateLix.Core.Library
{
    /// <summary>
    /// Owns the on-disk layout of a library folder: category folders, each holding one folder
    /// per entry, each of which holds the entry's own files plus a small entry.json record.
    /// </summary>
    public sealed class LibraryStore
    {
        /// <summary>
        /// Reserved name. Add refuses source files with this name, case-insensitively, so they
        /// cannot overwrite the record. Search only counts a folder as an entry when this file is
        /// present.
        /// </summary>
        public const string EntryFileName = "entry.json";

        /// <summary>
        /// May be relative or empty. EnsureCategoryInsideLibrary treats an empty root as the
        /// current directory.
        /// </summary>
        private readonly string _libraryRoot;

        public LibraryStore(string libraryRoot)
        {
            _libraryRoot = libraryRoot;
        }

        /// <summary>
        /// Copies the given files into a new <c>library/&lt;category&gt;/&lt;slug(title)&gt;/</c>
        /// folder and writes an entry.json alongside them. Existing files in a same-titled entry
        /// are overwritten; files from an earlier add that aren't in the new list are left in
        /// place.
        /// </summary>
        public LibraryAddResult Add(string category, string title, IList<string> files, JObject metadata)
        {
            // Example: "Solar PV (v2)!" lowercases to "solar pv (v2)!", each run of non a-z0-9
            // becomes one dash, giving "solar-pv-v2-", and trimming gives "solar-pv-v2".
            string slug = Slugify(title);
            if (slug.Length == 0)
            {
                throw new ToolArgumentException(
                    "Parameter 'title' must contain at least one letter (a-z) or digit.");
            }

            // Every file is checked before any folder is created, so a missing file or a reserved
            // name fails the call without writing anything.
            foreach (string file in files)
            {
                if (!File.Exists(file))
                {
                    throw new ToolArgumentException("File not found: " + file);
                }

                if (string.Equals(Path.GetFileName(file), EntryFileName, StringComparison.OrdinalIgnoreCase))
                {
                    throw new ToolArgumentException(
                        "A file named '" + EntryFileName + "' cannot be added: the library keeps " +
                        "each entry's own record under that name.");
                }
            }

            // The category is lowercased, so "Templates" and "templates" land in the same folder
            // even on a case-sensitive file system.
            string categoryName = category.ToLowerInvariant();
            // Rejects names that resolve outside the root, such as "../other", and also an empty
            // category, because that resolves to the root itself.
            EnsureCategoryInsideLibrary(categoryName);
            string entryDir = Path.Combine(Path.Combine(_libraryRoot, categoryName), slug);
            // This is a no-op when the folder exists, so adding the same title again merges into
            // the existing entry.
            Directory.CreateDirectory(entryDir);

            foreach (string file in files)
            {
                // Files are flattened by file name. Two sources with the same name from different
                // folders end up in one file, and the later one wins.
                File.Copy(file, Path.Combine(entryDir, Path.GetFileName(file)), overwrite: true);
            }

            var record = new JObject();
            record["title"] = title;
            // Cloned so the caller's JObject is not attached to the record. Null metadata becomes
            // an empty object, so every record written here has a metadata object.
            record["metadata"] = metadata != null ? (JObject)metadata.DeepClone() : new JObject();
            File.WriteAllText(
                Path.Combine(entryDir, EntryFileName),
                record.ToString(Formatting.Indented));

            // Returns the lowercased category and the title exactly as given.
            return new LibraryAddResult
            {
                Category = categoryName,
                Title = title,
                Path = entryDir
            };
        }

        /// <summary>
        /// Lists entries under the library folder, optionally filtered to one category and/or by a
        /// case-insensitive substring matched against title and every metadata value. A missing
        /// library folder yields an empty result, not an error.
        /// </summary>
        public LibrarySearchResult Search(string category, string query)
        {
            // An empty or null category means every category folder. A named category that has no
            // folder yields an empty result rather than an error.
            var result = new LibrarySearchResult();

            if (!Directory.Exists(_libraryRoot))
            {
                return result;
            }

            var categories = new List<string>();
            if (!string.IsNullOrEmpty(category))
            {
                string categoryName = category.ToLowerInvariant();
                EnsureCategoryInsideLibrary(categoryName);
                string categoryDir = Path.Combine(_libraryRoot, categoryName);
                if (Directory.Exists(categoryDir))
                {
                    categories.Add(categoryDir);
                }
            }
            else
            {
                // Categories and entries are sorted ordinally and case-insensitively, so results
                // come out in the same order whatever the file system lists first.
                categories.AddRange(Directory.GetDirectories(_libraryRoot));
                categories.Sort(StringComparer.OrdinalIgnoreCase);
            }

            foreach (string categoryPath in categories)
            {
                string[] entryDirs = Directory.GetDirectories(categoryPath);
                Array.Sort(entryDirs, StringComparer.OrdinalIgnoreCase);

                foreach (string entryDir in entryDirs)
                {
                    string recordPath = Path.Combine(entryDir, EntryFileName);
                    // Folders without an entry.json are skipped without a warning.
                    if (!File.Exists(recordPath))
                    {
                        continue;
                    }

                    JObject record;
                    try
                    {
                        // A malformed record or a read failure adds a warning and skips that
                        // entry, so one bad entry does not stop the search.
                        record = JObject.Parse(File.ReadAllText(recordPath));
                    }
                    catch (Exception ex) when (ex is JsonException || ex is IOException)
                    {
                        result.Warnings.Add(
                            "Skipped a library entry whose entry.json could not be read: " + entryDir);
                        continue;
                    }

                    // When the title is absent or not a string, the folder name, which is the
                    // slug, is used instead.
                    string title = record["title"] != null && record["title"].Type == JTokenType.String
                        ? (string)record["title"]
                        : Path.GetFileName(entryDir);
                    var metadata = record["metadata"] as JObject;

                    // An empty query keeps every entry.
                    if (!string.IsNullOrEmpty(query) && !Matches(title, metadata, query))
                    {
                        continue;
                    }

                    var stringMetadata = new Dictionary<string, string>();
                    if (metadata != null)
                    {
                        foreach (JProperty prop in metadata.Properties())
                        {
                            // JToken.ToString gives a string value as plain text, a number as its
                            // text, and a nested object or array as indented JSON.
                            stringMetadata[prop.Name] = prop.Value != null ? prop.Value.ToString() : null;
                        }
                    }

                    result.Results.Add(new LibraryEntryDto
                    {
                        Category = Path.GetFileName(categoryPath),
                        Title = title,
                        Path = entryDir,
                        Metadata = stringMetadata
                    });
                }
            }

            return result;
        }

        /// <summary>
        /// Checks the title first, then each metadata value, using the same string conversion as
        /// the listing. For example, metadata {"sector":"Solar"} matches the query "sol", and a
        /// query can also hit text inside nested JSON.
        /// </summary>
        private static bool Matches(string title, JObject metadata, string query)
        {
            if (title != null && title.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0)
            {
                return true;
            }

            if (metadata != null)
            {
                foreach (JProperty prop in metadata.Properties())
                {
                    string value = prop.Value != null ? prop.Value.ToString() : null;
                    if (value != null && value.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0)
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Both paths are made absolute before comparing. The root gets a trailing separator so
        /// that a sibling folder such as "lib2" does not pass as inside the root "lib". The prefix
        /// test ignores case.
        /// </summary>
        private void EnsureCategoryInsideLibrary(string categoryName)
        {
            string root = Path.GetFullPath(string.IsNullOrEmpty(_libraryRoot) ? "." : _libraryRoot);
            string rootPrefix = root.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal)
                ? root
                : root + Path.DirectorySeparatorChar;
            string categoryDir = Path.GetFullPath(Path.Combine(root, categoryName));
            if (!categoryDir.StartsWith(rootPrefix, StringComparison.OrdinalIgnoreCase))
            {
                throw new ToolArgumentException(
                    "Parameter 'category' must name a folder inside the library.");
            }
        }

        /// <summary>
        /// Only ASCII letters and digits survive. Every other run of characters, including
        /// non-ASCII letters, becomes a single dash, and leading and trailing dashes are removed. A
        /// null title, or one with no ASCII letter or digit, gives an empty slug, which Add
        /// rejects.
        /// </summary>
        private static string Slugify(string title)
        {
            string lower = (title ?? string.Empty).ToLowerInvariant();
            string slug = Regex.Replace(lower, @"[^a-z0-9]+", "-");
            return slug.Trim('-');
        }
    }
}
