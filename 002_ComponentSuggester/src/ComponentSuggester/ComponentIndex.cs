/*
 * Keeps a phrase index of the component library, mapping each upper-cased phrase to the library
 * items whose equation-node names contain it, and saves the map as JSON. CreateFromFile loads a
 * saved index or writes a fresh empty one. UpdateWithCurrentLibrary then walks the folder tree,
 * reindexes files written after the last save, drops items whose files are gone and saves again.
 * Queries look phrases up upper-cased and can combine several as an intersection or a union.
 * Queries and updates on one instance share a lock, while the Flags path and the every-word switch
 * are static.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using FenbeRo;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ComponentSuggester
{
    /// <summary>
    /// The base dictionary is the index itself: keys are upper-cased phrases and values the items
    /// indexed under them, so one item sits in one list per phrase.
    /// </summary>
    public class ComponentIndex : Dictionary<string, List<IComponentLibraryItem>>, IComponentIndex
    {
        /// <summary>
        /// Used to skip components not modified since the last save; it is set from the file's
        /// write time on load and after each save, and is never serialized.
        /// </summary>
        [JsonIgnore] private DateTime LastSaved { get; set; }

        [JsonIgnore] public string FullPath { get; private set; }

        [JsonIgnore] public static ComponentIndex CurrentIndex { get; set; }

        /// <summary>
        /// Stripped from both ends of each word, so "(Q)" is indexed as "Q".
        /// </summary>
        private static readonly char[] UnwantedChars = new char[] { '(', ')', ' '};

        public ComponentIndex()
        {
        }

        /// <summary>
        /// Creates an empty index for the given file and writes it at once, replacing what the file
        /// held. LastSaved keeps its default minimum, so the first update indexes every component.
        /// </summary>
        public ComponentIndex(FileInfo index)
        {

            if (index == null) throw new ArgumentNullException("index");

            FullPath = index.FullName;
            var directory = index.DirectoryName;
            if (string.IsNullOrEmpty(directory)) throw new CalmetoReportException("Cannot find the directory for the index");
            // The flags folder is static, so the most recently constructed or loaded index sets it
            // for every index.
            _flagDirectory = Path.Combine(directory, "Flags");

            try
            {
                File.WriteAllText(FullPath, JsonConvert.SerializeObject(this));
            }
            catch (IOException)
            {
                throw new CalmetoReportException("Calmeto could not access your component library index file. It may be in use by another program. Calmeto cannot update your component library at this time.");
            }
        }

        /// <summary>
        /// Probes the file by opening it for reading; any failure is reported as a telemetry issue
        /// and gives false.
        /// </summary>
        private static bool indexFileCanBeOpened(FileInfo locationCurrentIndex)
        {
            try
            {
                using (var stream = locationCurrentIndex.OpenRead())
                {
                    if (stream == null)
                    {
                        return false;
                    }

                    stream.Close();
                }
            }
            catch (Exception)
            {
                Telemetry.SubmitIssue("Could not access the component index");
                return false;
            }

            return true;
        }

        public List<IComponentLibraryItem> Suggest(IList<string> phrases, bool matchAll)
        {
            lock (_syncRoot)
            {
                if (matchAll) return suggestMatchAll(this, phrases);

                return suggestMatchAny(this, phrases);
            }
        }

        /// <summary>
        /// Intersection: starts from a copy of the first phrase's matches and removes each item
        /// missing from any phrase's list, leaving the index lists untouched. For A → {x, y} and B
        /// → {y, z} the result is {y}. A phrase given twice makes Dictionary.Add throw.
        /// </summary>
        private static List<IComponentLibraryItem> suggestMatchAll(ComponentIndex currentIndex, IList<string> phrases)
        {
            if (phrases == null || phrases.Count == 0) return new List<IComponentLibraryItem>();

            var allMatches = new Dictionary<string, List<IComponentLibraryItem>>();
            foreach (var phrase in phrases)
            {
                allMatches.Add(phrase, privSuggest(currentIndex, phrase));
            }

            var suggestions = allMatches.Values.First().ToList();

            foreach (var match in allMatches.Values.First())
            {
                foreach (var kvp in allMatches)
                {
                    if (!kvp.Value.Contains(match))
                    {
                        suggestions.Remove(match);
                    }
                }
            }

            return suggestions;
        }

        /// <summary>
        /// Union in first-seen order without repeats; for A → {x, y} and B → {y, z} it returns {x,
        /// y, z}.
        /// </summary>
        private static List<IComponentLibraryItem> suggestMatchAny(ComponentIndex currentIndex, IList<string> phrases)
        {
            var suggestions = new List<IComponentLibraryItem>();
            foreach (var phrase in phrases)
            {
                var matches = privSuggest(currentIndex, phrase);
                if (matches != null)
                {
                    foreach (var suggestion in matches)
                    {
                        if (!suggestions.Contains(suggestion)) suggestions.Add(suggestion);
                    }
                }
            }

            return suggestions;
        }

        /// <summary>
        /// A found phrase returns the index's own list, so a caller changing it changes the index;
        /// an unknown phrase gets a new empty list.
        /// </summary>
        private static List<IComponentLibraryItem> privSuggest(ComponentIndex currentIndex, string phrase)
        {
            if (currentIndex.ContainsKey(phrase.ToUpper()))
            {
                return currentIndex[phrase.ToUpper()];
            }
            return new List<IComponentLibraryItem>();
        }

        public List<IComponentLibraryItem> Suggest(string phrase)
        {
            lock (_syncRoot)
            {
                return privSuggest(this, phrase);
            }
        }

        /// <summary>
        /// Runs the update on the thread pool and drops its result; the lock in
        /// UpdateWithCurrentLibrary holds queries back until it ends.
        /// </summary>
        public void UpdateWithCurrentLibraryAsync(IComponentLibrary component, IProject project)
        {
            var processComponents = new Task(() => { UpdateWithCurrentLibrary(component, project); });
            processComponents.Start();
        }

        public bool UpdateWithCurrentLibrary(IComponentLibrary componentLibrary, IProject project)
        {
            lock (_syncRoot)
            {
                return updateWithNewLibrary(this, componentLibrary, project);
            }
        }

        /// <summary>
        /// Adds changed components, removes items whose files are gone, then saves; the save moves
        /// LastSaved so the next run only picks files written after it.
        /// </summary>
        private static bool updateWithNewLibrary(ComponentIndex currentIndex, IComponentLibrary componentLibrary, IProject project)
        {
            var rootFolder = componentLibrary.ComponentLibraryStructure();
            updateWithFolderAndChildren(currentIndex, rootFolder, project);
            removeDeleted(currentIndex, rootFolder);
            return saveIndex(currentIndex, currentIndex.FullPath);
        }

        private static void removeDeleted(ComponentIndex currentIndex, IComponentLibraryItem rootFolder)
        {
            var pathsToAllComponents = getFullPathAllComponents(rootFolder);
            // Only the lists change, never the dictionary, so iterating it is allowed; keys whose
            // lists become empty stay in the index.
            foreach (var keyAndComponents in currentIndex)
            {
                var toRemove = new List<IComponentLibraryItem>();
                foreach (var component in keyAndComponents.Value)
                {
                    if (!pathsToAllComponents.Contains(component.FullPath))
                    {
                        toRemove.Add(component);
                    }
                }
                // Removal waits until after the inner loop, since changing a list while
                // enumerating it throws.
                foreach (var remove in toRemove)
                {
                    keyAndComponents.Value.Remove(remove);
                }
            }
        }

        /// <summary>
        /// Collects the paths of file items only, at every depth; a null root gives an empty list.
        /// </summary>
        private static List<string> getFullPathAllComponents(IComponentLibraryItem rootFolder)
        {
            var paths = new List<string>();
            if (rootFolder == null) return new List<string>();
            if (rootFolder.IsFile) paths.Add(rootFolder.FullPath);
            foreach (var rootFolderChild in rootFolder.Children)
            {
                paths.AddRange(getFullPathAllComponents(rootFolderChild));
            }
            return paths;
        }

        private static bool saveIndex(ComponentIndex currentIndex, string saveLocation)
        {
            // Retries on IOException up to five times, 500 ms apart, so a locked file gets about
            // 2.5 seconds before false is returned.
            const int maxTries = 5;
            var count = 0;
            while (count < maxTries)
            {
                try
                {
                    // Type names are written as "$type" entries, which CreateFromFile checks
                    // before loading typed objects back.
                    File.WriteAllText(saveLocation,
                        JsonConvert.SerializeObject(currentIndex, new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Objects }));
                    // Using the file's own UTC write time keeps LastSaved on the same clock as the
                    // items' LastUpdated values it is compared with.
                    currentIndex.LastSaved = File.GetLastWriteTimeUtc(saveLocation);
                    return true;
                }
                catch (IOException)
                {
                    Thread.Sleep(500);
                    count++;
                }
            }
            return false;
        }

        /// <summary>
        /// Static, so it applies to every index; when set, each word of a node name is indexed
        /// besides the full name.
        /// </summary>
        public static bool IndexUnderEveryWord { get; set; }

        private static void updateWithFolderAndChildren(ComponentIndex currentIndex, IComponentLibraryItem pFolder, IProject project)
        {
            if (pFolder == null) return;
            if (isFlagsFolder(pFolder)) return;
            // An item with children is walked as a folder; any other item, whether a file or an
            // empty folder, goes on as a component.
            foreach (var child in pFolder.Children)
            {
                if (child.HasChildren) updateWithFolderAndChildren(currentIndex, child, project);
                else updateWithComponent(currentIndex, child, project);
            }
        }

        private static bool isFlagsFolder(IComponentLibraryItem pFolder)
        {
            // Compares by exact string with the static Flags path, so only that folder and its
            // whole subtree are skipped.
            return pFolder.HasChildren && pFolder.FullPath == _flagDirectory;
        }

        private static void updateWithComponent(ComponentIndex currentIndex, IComponentLibraryItem itemAsComponent, IProject project)
        {
            // Folder items keep the default LastUpdated, DateTime.MinValue, which is never after
            // LastSaved, so empty folders stop here.
            if (itemAsComponent.LastUpdated <= currentIndex.LastSaved) return;

            updateWithNewComponent(currentIndex, itemAsComponent, project);
        }

        private static void updateWithNewComponent(ComponentIndex currentIndex, IComponentLibraryItem itemAsComponent, IProject project)
        {
            foreach (var phrase in phrasesToIndexUnder(itemAsComponent, project))
            {
                if (currentIndex.ContainsKey(phrase.ToUpper()))
                {
                    currentIndex[phrase.ToUpper()].Add(itemAsComponent);
                    continue;
                }

                var entryPoints = new List<IComponentLibraryItem> { itemAsComponent };
                currentIndex.Add(phrase.ToUpper(), entryPoints);
            }
        }

        private static List<string> phrasesToIndexUnder(IComponentLibraryItem itemAsComponent, IProject project)
        {
            // Loading also copies the description onto the item, so it is saved with the index; a
            // component that does not load gets no phrases.
            var loadedProject = project.LoadComponentInternal(itemAsComponent.FullPath);
            if (loadedProject == null) return new List<string>();
            itemAsComponent.Description = loadedProject.Description;
            var phrases = new List<string>();
            foreach (var node in loadedProject.EquationNodes())
            {
                var vars = node.VariablesUsedInEquation;
                // Only nodes that hold an equation and use at least one variable give phrases.
                if (node.EquationOBXInternal != "" && vars != null && vars.Count > 0)
                {
                    var keyPhrases = extractPhrasesFromName(node.Name);
                    try
                    {
                        foreach (var keyPhrase in keyPhrases)
                        {
                            // Deduplication here is case-sensitive; upper-casing happens later in
                            // updateWithNewComponent.
                            if (!phrases.Contains(keyPhrase))
                            {
                                phrases.Add(keyPhrase);
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            return phrases;
        }

        /// <summary>
        /// Always yields the trimmed full name. With IndexUnderEveryWord set, "Flow rate (Q)" also
        /// yields "Flow", "rate" and "Q", while a word such as "%x%" is left out.
        /// </summary>
        private static List<string> extractPhrasesFromName(string name)
        {
            var phrases = new List<string>();
            phrases.Add(name.Trim());
            if (IndexUnderEveryWord)
            {
                var words = name.Split(new char[] {' '});
                for(var i = 0; i < words.Length; i++)
                {
                    words[i] = words[i].Trim(UnwantedChars);
                    if (words[i].StartsWith("%") && words[i].EndsWith("%")) continue;
                    phrases.Add(words[i]);
                }
            }
            return phrases;
        }

        public static ComponentIndex CreateFromFile(FileInfo locationCurrentIndex)
        {
            // Thrown when locationCurrentIndex == deleted
            if (!locationCurrentIndex.Exists) throw new ArgumentException("locationCurrentIndex does not exist");
            // An unreadable file gives null, whereas a readable one with rejected content is
            // replaced below.
            if (!indexFileCanBeOpened(locationCurrentIndex)) return null;

            object loadedIndex = null;
            try
            {
                var json = File.ReadAllText(locationCurrentIndex.FullName);
                // Typed objects are loaded only when every "$type" in the text names an index
                // type; otherwise, or on a JSON error, loadedIndex stays null.
                if (namesOnlyIndexTypes(json))
                {
                    loadedIndex = JsonConvert.DeserializeObject<ComponentIndex>(json, new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Objects });
                }
            }
            catch (JsonException)
            {
            }
            catch (IOException)
            {
                return null;
            }

            var newIndex = loadedIndex as ComponentIndex;

            // A rejected or unparsable file leads to a new empty index, which the constructor
            // writes over it.
            if (newIndex == null) return new ComponentIndex(locationCurrentIndex);

            // Components written after the file's last write time are reindexed on the next
            // update.
            newIndex.LastSaved = locationCurrentIndex.LastWriteTimeUtc;
            newIndex.FullPath = locationCurrentIndex.FullName;
            _flagDirectory = Path.Combine(locationCurrentIndex.DirectoryName, "Flags");
            return newIndex;
        }

        /// <summary>
        /// Walks every token and requires each "$type" property to be a string accepted by
        /// isIndexType; text that is not an object or array passes and is left to the typed
        /// deserializer.
        /// </summary>
        private static bool namesOnlyIndexTypes(string json)
        {
            var container = JsonConvert.DeserializeObject<JToken>(json) as JContainer;
            if (container == null) return true;
            return container.DescendantsAndSelf().OfType<JProperty>().Where(p => p.Name == "$type")
                .All(p => p.Value.Type == JTokenType.String && isIndexType((string)p.Value));
        }

        /// <summary>
        /// Accepts only "Type.FullName, AssemblyName" with exactly two parts, naming ComponentIndex
        /// or ComponentLibraryItem from this assembly; a name that also carries a version has more
        /// comma parts and is refused.
        /// </summary>
        private static bool isIndexType(string typeName)
        {
            var parts = typeName.Split(',');
            if (parts.Length != 2) return false;
            var name = parts[0].Trim();
            var assembly = parts[1].Trim();
            return (name == typeof(ComponentIndex).FullName || name == typeof(ComponentLibraryItem).FullName)
                   && assembly == typeof(ComponentIndex).Assembly.GetName().Name;
        }

        /// <summary>
        /// Set from the index file's folder by the constructor and CreateFromFile, and read by
        /// isFlagsFolder.
        /// </summary>
        private static string _flagDirectory;

        private readonly object _syncRoot = new object();
    }
}
