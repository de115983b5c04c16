/*
 * Serves engine requests for a model file: loading and validating it into a snapshot, reading or
 * exporting its text, editing it, compiling it to a workbook and reading computed values back.
 * Every public method does its engine work under the shared HeadlessHost.EngineLock and
 * initializes the host inside that lock. LoadModel keeps a small static cache of snapshots checked
 * against the file's last-write time and length. ReadValues reuses a cached compile when there is
 * one, otherwise compiles to a temporary workbook, then narrows each requested name's series by
 * period range and element filter into DTOs. Most methods wrap unexpected exceptions in
 * OpenboxEngineException and let that type pass through unchanged.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using ModelMaker;
using FenbeRo;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;
using BrateLix.Core.Tools;

namespace BrateLix.Engine
{
    /// <summary>The real engine: opens a model with the real loader and walks the model tree into a snapshot.</summary>
    public sealed class RealEngine : IOpenboxEngine
    {
        // A snapshot is a full tree walk; cache by (path, mtime, size) with a small bound. A save (new mtime)
        // invalidates cleanly, so stale data is never served silently.
        private const int CacheCapacity = 8;
        /// <summary>
        /// Static, so one cache serves every instance and is only touched under the engine lock;
        /// keys compare case-insensitively, so paths differing only in case share an entry.
        /// </summary>
        private static readonly Dictionary<string, CacheEntry> _cache =
            new Dictionary<string, CacheEntry>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Keys in insertion order, oldest at index 0; a cache hit does not move its key, so
        /// eviction removes the first-inserted key rather than the least recently used.
        /// </summary>
        private static readonly List<string> _cacheOrder = new List<string>();

        /// <summary>
        /// The file's size and write time when the snapshot was built; both must still match for
        /// the snapshot to be reused.
        /// </summary>
        private sealed class CacheEntry
        {
            public DateTime LastWriteUtc;
            public long Length;
            public ModelSnapshot Snapshot;
        }

        public ModelSnapshot LoadModel(string modelPath)
        {
            ProjectLoader.EnsureFileExists(modelPath);
            var info = new FileInfo(modelPath);
            // The full path is the key, so relative and absolute spellings of one file share a
            // cache entry.
            string key = info.FullName;

            lock (HeadlessHost.EngineLock)
            {
                CacheEntry cached;
                if (_cache.TryGetValue(key, out cached)
                    && cached.LastWriteUtc == info.LastWriteTimeUtc && cached.Length == info.Length)
                    return cached.Snapshot;

                // Reached only on a miss, so a cached snapshot is returned without initializing
                // the host.
                HeadlessHost.EnsureInitialized();

                var loadWarnings = new List<string>();
                string detectedFormat;
                // Loading sits outside the try, so its exceptions reach the caller unwrapped.
                IProject project = ProjectLoader.LoadCore(modelPath, loadWarnings, out detectedFormat);

                try
                {
                    FormulaConstancy snapshotConstancy;
                    List<IProblem> problems = HeadlessValidator.Validate(project, loadWarnings, out snapshotConstancy);
                    ModelSnapshot snapshot;
                    // The constancy value from validation stays in effect only while the snapshot
                    // is built.
                    using (FormulaConstancy.Use(snapshotConstancy))
                        snapshot = SnapshotBuilder.Build(project, problems, loadWarnings, detectedFormat, snapshotConstancy);
                    // The path is stored as the caller spelled it, so a later hit under another
                    // spelling gets the first caller's ModelPath; the returned object is the
                    // cached instance itself.
                    snapshot.ModelPath = modelPath;

                    // Eviction happens only when a new key is added, e.g. a ninth file drops
                    // _cacheOrder[0]; refreshing a stale entry for an existing key keeps its place
                    // in the order.
                    if (_cacheOrder.Count >= CacheCapacity && !_cache.ContainsKey(key))
                    {
                        _cache.Remove(_cacheOrder[0]);
                        _cacheOrder.RemoveAt(0);
                    }
                    if (!_cache.ContainsKey(key))
                        _cacheOrder.Add(key);
                    _cache[key] = new CacheEntry { LastWriteUtc = info.LastWriteTimeUtc, Length = info.Length, Snapshot = snapshot };
                    return snapshot;
                }
                catch (OpenboxEngineException)
                {
                    throw;
                }
                catch (Exception ex)
                {
                    throw new OpenboxEngineException(ErrorCode.Internal,
                        "Failed to validate/snapshot model: " + ex.Message, ex.ToString());
                }
            }
        }

        public ModelMarkup ReadMarkup(string modelPath)
        {
            ProjectLoader.EnsureFileExists(modelPath);
            lock (HeadlessHost.EngineLock)
            {
                HeadlessHost.EnsureInitialized();
                var warnings = new List<string>();
                string format;
                string text;
                // Reads the text without building a project, so a failure here is reported as
                // FormatNotSupported rather than Internal.
                try { text = ProjectLoader.ReadModelMarkup(modelPath, warnings, out format); }
                catch (OpenboxEngineException) { throw; }
                catch (Exception ex)
                {
                    throw new OpenboxEngineException(ErrorCode.FormatNotSupported,
                        "Failed to read model file: " + ex.Message, ex.ToString());
                }
                return new ModelMarkup { Text = text, Warnings = warnings };
            }
        }

        public ModelMarkup ExportMarkup(string modelPath)
        {
            ProjectLoader.EnsureFileExists(modelPath);
            lock (HeadlessHost.EngineLock)
            {
                HeadlessHost.EnsureInitialized();

                var warnings = new List<string>();
                string detectedFormat;
                var project = ProjectLoader.LoadCore(modelPath, warnings, out detectedFormat);

                try
                {
                    // Validation runs for its effect on the project; its result and its warnings,
                    // collected in a throwaway list, are discarded and never reach the notes.
                    HeadlessValidator.Validate(project, new List<string>());
                    List<string> notes = LoadWarnings.Summarise(warnings, null);
                    // The extra note depends on whether the loader detected a format, passed in as
                    // detectedFormat == null.
                    notes.Add(TextExport.WhatTheTextLeavesOut(project, detectedFormat == null));
                    var copyFormulas = new Commands.CopyFormulasCommand(project);
                    return new ModelMarkup { Text = copyFormulas.GenerateText(), Warnings = notes };
                }
                catch (OpenboxEngineException)
                {
                    throw;
                }
                catch (Exception ex)
                {
                    throw new OpenboxEngineException(ErrorCode.Internal,
                        "Failed to write the model as text: " + ex.Message, ex.ToString());
                }
            }
        }

        public EditResult EditModel(EditRequest request)
        {
            if (request == null) throw new ArgumentNullException("request");
            // ModelPath is optional here; the file's existence is checked only when a path is
            // given.
            if (!string.IsNullOrEmpty(request.ModelPath))
                ProjectLoader.EnsureFileExists(request.ModelPath);

            lock (HeadlessHost.EngineLock)
            {
                HeadlessHost.EnsureInitialized();
                try { return ModelEditor.Edit(request); }
                catch (OpenboxEngineException) { throw; }
                catch (Exception ex)
                {
                    throw new OpenboxEngineException(ErrorCode.Internal,
                        "Failed to edit the model: " + ex.Message, ex.ToString());
                }
            }
        }

        public CompileResult Compile(string modelPath, string outputPath, bool overwrite)
        {
            ProjectLoader.EnsureFileExists(modelPath);
            // Argument checks run before taking the lock, so a bad output path fails without
            // waiting on other engine calls.
            if (string.IsNullOrEmpty(outputPath))
                throw new OpenboxEngineException(ErrorCode.InvalidArgument, "no output path supplied", null);
            if (!outputPath.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase))
                throw new OpenboxEngineException(ErrorCode.InvalidArgument,
                    "headless compile writes .xlsx only; requested '" + Path.GetExtension(outputPath) + "'", null);

            var warnings = new List<string>();
            // Started before the lock, so ElapsedMs includes time spent waiting for it.
            var sw = Stopwatch.StartNew();

            lock (HeadlessHost.EngineLock)
            {
                HeadlessHost.EnsureInitialized();
                if (File.Exists(outputPath))
                {
                    if (!overwrite)
                        throw new OpenboxEngineException(ErrorCode.InvalidArgument,
                            "output file already exists (pass overwrite=true): " + outputPath, null);
                    // With overwrite set, the existing workbook is removed before compiling
                    // begins.
                    File.Delete(outputPath);
                }

                CompiledValues captured = WorkbookCompiler.CompileAndCapture(modelPath, outputPath, warnings);
                return new CompileResult { WorkbookPath = captured.WorkbookPath, Warnings = warnings, ElapsedMs = sw.ElapsedMilliseconds };
            }
        }

        public IList<SeriesDto> ReadValues(string modelPath, string workbookPath, IReadOnlyList<string> names, string periods, IReadOnlyList<string> elements)
        {
            ProjectLoader.EnsureFileExists(modelPath);
            lock (HeadlessHost.EngineLock)
            {
                HeadlessHost.EnsureInitialized();

                CompiledValues computed;
                // Falls back to a full compile when no captured values are held for this model.
                if (!WorkbookCompiler.TryGetCached(modelPath, out computed))
                {
                    string tempDir = Path.Combine(Path.GetTempPath(), "bratelix");
                    Directory.CreateDirectory(tempDir);
                    // A fresh GUID name under the temp folder gives each call its own workbook
                    // file.
                    string temp = Path.Combine(tempDir, Guid.NewGuid().ToString("N") + ".xlsx");
                    computed = WorkbookCompiler.CompileAndCapture(modelPath, temp, new List<string>());
                }

                int startIndex;
                int endIndexExclusive;
                ResolvePeriodRange(periods, computed.PeriodLabels.Length, out startIndex, out endIndexExclusive);

                var result = new List<SeriesDto>();
                foreach (string name in names)
                {
                    List<HeadlessSeries> matches;
                    // An unknown name throws at once and drops results already gathered for
                    // earlier names; the closest known name, if any, goes in the detail.
                    if (!computed.ByName.TryGetValue(name, out matches))
                    {
                        string near = NameSuggester.Suggest(name, computed.ByName.Keys);
                        throw new OpenboxEngineException(ErrorCode.NameNotFound,
                            "Name not found: " + name,
                            near == null ? null : "Did you mean [" + near + "]?");
                    }
                    foreach (HeadlessSeries s in matches)
                    {
                        if (!MatchesElementFilter(s, elements)) continue;
                        result.Add(ToSeriesDto(s, computed.PeriodLabels, startIndex, endIndexExclusive));
                    }
                }
                return result;
            }
        }
        /// <summary>
        /// Turns a 1-based inclusive "from:to" text into a 0-based half-open range: with 10
        /// periods, "3:5" gives 2..5 (indices 2, 3, 4) and "0:20" gives 0..10. Empty, "all" or
        /// unparsable text keeps the whole range, and a reversed range such as "5:2" becomes empty.
        /// </summary>
        private static void ResolvePeriodRange(string periods, int available, out int startIndex, out int endIndexExclusive)
        {
            startIndex = 0;
            endIndexExclusive = available;
            if (string.IsNullOrEmpty(periods) || string.Equals(periods, "all", StringComparison.OrdinalIgnoreCase))
                return;
            string[] parts = periods.Split(':');
            int from, to;
            if (parts.Length != 2 || !int.TryParse(parts[0], out from) || !int.TryParse(parts[1], out to))
                return;
            startIndex = Math.Max(0, from - 1);
            endIndexExclusive = Math.Min(available, to);
            if (startIndex >= endIndexExclusive)
            {
                startIndex = 0;
                endIndexExclusive = 0;
            }
        }

        private static bool MatchesElementFilter(HeadlessSeries series, IReadOnlyList<string> elements)
        {
            if (elements == null || elements.Count == 0) return true;
            // Once a filter is given, a series with no element combination never matches.
            if (series.ElementCombination == null) return false;
            foreach (string e in elements)
            {
                if (string.Equals(series.ElementCombination, e, StringComparison.OrdinalIgnoreCase))
                    return true;
                // A filter value matches the whole combination or any comma-separated member,
                // trimmed and case-insensitive; "North, Retail" matches "retail".
                foreach (string member in series.ElementCombination.Split(','))
                {
                    if (string.Equals(member.Trim(), e, StringComparison.OrdinalIgnoreCase))
                        return true;
                }
            }
            return false;
        }

        private static SeriesDto ToSeriesDto(HeadlessSeries series, string[] periodLabels, int startIndex, int endIndexExclusive)
        {
            var dto = new SeriesDto
            {
                Name = series.Name,
                Element = series.ElementCombination,
                Units = series.Units,
                Periods = new List<string>(),
                Values = new List<double?>()
            };
            // A constant series yields its single first value with no period labels and ignores
            // the requested range.
            if (series.IsConstant)
            {
                if (series.Values.Length > 0)
                {
                    dto.Values.Add(series.Values[0]);
                    AddError(dto, series, 0);
                    AddText(dto, series, 0);
                }
                return dto;
            }
            // Also bounded by the series length, so a series shorter than the period labels stops
            // early.
            for (int i = startIndex; i < endIndexExclusive && i < series.Values.Length; i++)
            {
                dto.Periods.Add(periodLabels[i]);
                dto.Values.Add(series.Values[i]);
                AddError(dto, series, i);
                AddText(dto, series, i);
            }
            return dto;
        }

        /// <summary>
        /// The error is keyed by its position in dto.Values, not the capture index: with a range
        /// starting at index 2, capture 2 is stored under key 0.
        /// </summary>
        private static void AddError(SeriesDto dto, HeadlessSeries series, int captureIndex)
        {
            if (series.Errors == null) return;
            string message = series.Errors[captureIndex];
            if (message == null) return;
            if (dto.Errors == null) dto.Errors = new Dictionary<int, string>();
            dto.Errors[dto.Values.Count - 1] = message;
        }
        /// <summary>
        /// Keyed the same way as AddError, by position in dto.Values, and only non-null text
        /// creates the dictionary.
        /// </summary>
        private static void AddText(SeriesDto dto, HeadlessSeries series, int captureIndex)
        {
            if (series.Text == null) return;
            string value = series.Text[captureIndex];
            if (value == null) return;
            if (dto.Text == null) dto.Text = new Dictionary<int, string>();
            dto.Text[dto.Values.Count - 1] = value;
        }
    }
}
