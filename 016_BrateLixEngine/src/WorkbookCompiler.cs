/*
 * Compiles a model file into a workbook without an interactive session and returns its series
 * values grouped by name, keeping recent results in a small static cache. CompileAndCapture loads
 * the project, validates it, builds the workbook under the localization the validator returns,
 * adds fixed caveats to the warnings, then groups the series by name and caches the result.
 * TryGetCached returns a stored result only while the file's full path, last-write time and length
 * still match what Cache recorded.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ModelMaker;
using FenbeRo;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Tools;

namespace BrateLix.Engine
{
    internal static class WorkbookCompiler
    {
        /// <summary>
        /// A third distinct path evicts the earliest-added one.
        /// </summary>
        private const int CacheCapacity = 2;

        private sealed class CacheEntry
        {
            public DateTime LastWriteUtc;
            public long Length;
            public CompiledValues Values;
        }

        /// <summary>
        /// Keyed by full path with case-insensitive comparison, so relative or differently cased
        /// spellings of one file share a single entry.
        /// </summary>
        private static readonly Dictionary<string, CacheEntry> _cache =
            new Dictionary<string, CacheEntry>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Keys in first-insertion order, and index 0 is evicted next; re-caching an existing path
        /// does not move it.
        /// </summary>
        private static readonly List<string> _cacheOrder = new List<string>();

        /// <summary>
        /// Return cached compiled values if the model file is unchanged since
        /// we last compiled it.
        /// </summary>
        public static bool TryGetCached(string modelPath, out CompiledValues values)
        {
            values = null;
            var fi = new FileInfo(modelPath);
            CacheEntry entry;
            // A hit needs both the timestamp and the byte length to be unchanged; if either
            // differs the caller must recompile.
            if (_cache.TryGetValue(fi.FullName, out entry)
                && entry.LastWriteUtc == fi.LastWriteTimeUtc
                && entry.Length == fi.Length)
            {
                values = entry.Values;
                return true;
            }
            return false;
        }

        /// <summary>Store compiled values keyed by (path, last-modified, length).</summary>
        public static void Cache(string modelPath, CompiledValues values)
        {
            var fi = new FileInfo(modelPath);
            var key = fi.FullName;
            // Eviction happens only when the cache is full and the key is new: with A and B
            // cached, caching C leaves B and C, while caching B again just overwrites its entry.
            if (_cacheOrder.Count >= CacheCapacity && !_cache.ContainsKey(key))
            {
                _cache.Remove(_cacheOrder[0]);
                _cacheOrder.RemoveAt(0);
            }
            if (!_cache.ContainsKey(key)) _cacheOrder.Add(key);
            // The file stamp is read when Cache is called, not when compilation started.
            _cache[key] = new CacheEntry
            {
                LastWriteUtc = fi.LastWriteTimeUtc,
                Length = fi.Length,
                Values = values,
            };
        }

        public static CompiledValues CompileAndCapture(string modelPath, string outputPath, List<string> warnings)
        {
            string friendlyName;
            var loadWarnings = new List<string>();
            IProject project = ProjectLoader.LoadCore(modelPath, loadWarnings, out friendlyName);
            // Loader warnings are collected separately and only their summary reaches the caller's
            // list.
            warnings.AddRange(LoadWarnings.Summarise(loadWarnings));

            // ---- pre-compile validation gate -------------------------------
            List<IProblem> problems;
            FormulaConstancy localization;
            try
            {
                // The validator also yields the localization that the build below runs under.
                problems = HeadlessValidator.Validate(project, warnings, out localization);
            }
            catch (Exception ex)
            {
                throw new OpenboxEngineException(ErrorCode.CompileFailed,
                    "pre-compile validation failed: " + ex.Message, ex.ToString());
            }
            // Any critical problem aborts; the message cites the first one and the details list
            // all of them.
            var criticals = problems.Where(p => p.Severity == Severity.CriticalError).ToList();
            if (criticals.Count > 0)
            {
                var first = criticals[0];
                throw new OpenboxEngineException(ErrorCode.CompileFailed,
                    "the model has critical validation errors: " + first.Message + " @ " + SafeWhere(first),
                    string.Join("\n", criticals.Select(p => "critical: " + p.Message + " @ " + SafeWhere(p))));
            }
            // Regular errors do not stop the build and are reported as warnings.
            foreach (var p in problems.Where(p => p.Severity == Severity.RegularError))
                warnings.Add("validation error (build continued): " + p.Message + " @ " + SafeWhere(p));

            // Read only to decide whether to add the PowerBI warning below.
            bool powerBiWanted = ModelMakerOptions.PowerBITable;

            // ---- build the real workbook -----------------------------------
            HeadlessBuildResult build;
            try
            {
                // The localization scope is disposed as soon as BuildWorkbook returns or throws.
                using (FormulaConstancy.Use(localization))
                    build = HeadlessWorkbookBuilder.BuildWorkbook(project, outputPath, false);
            }
            catch (OpenboxEngineException)
            {
                // Engine exceptions are rethrown unchanged so their own error codes survive;
                // anything else is wrapped as CompileFailed.
                throw;
            }
            catch (Exception ex)
            {
                throw new OpenboxEngineException(ErrorCode.CompileFailed,
                    "workbook build failed: " + ex.Message, ex.ToString());
            }

            // The builder can report failure through FailureReason instead of throwing.
            if (build.FailureReason != null)
                throw new OpenboxEngineException(ErrorCode.CompileFailed, build.FailureReason, null);

            warnings.AddRange(build.Warnings);
            // These caveats are added on every successful headless compile.
            warnings.Add("cell comments are not written by headless compile");
            warnings.Add("the workbook lacks Calmeto sheet properties: it opens fine in Excel but is not round-trippable by the Calmeto add-in/ExcelEditor");
            if (build.OptimisationMacroNeeded)
                warnings.Add("the model is circular: the required optimisation macro is only added by an interactive build, so circular values in this workbook may not be fully resolved — treat run_checks results with caution");
            if (powerBiWanted)
                warnings.Add("the PowerBI table sheet is not generated by headless compile");

            // ---- build the values response ---------------------------------
            var byName = new Dictionary<string, List<HeadlessSeries>>(StringComparer.OrdinalIgnoreCase);
            // Series sharing a name (case-insensitive) go into one list in build order.
            foreach (var s in build.Series)
            {
                List<HeadlessSeries> group;
                if (!byName.TryGetValue(s.Name, out group))
                    byName[s.Name] = group = new List<HeadlessSeries>();
                group.Add(s);
            }

            var result = new CompiledValues
            {
                WorkbookPath = build.WorkbookPath,
                PeriodLabels = build.PeriodLabels,
                ByName = byName,
                Warnings = new List<string>(warnings),
            };
            Cache(modelPath, result);
            return result;
        }

        /// <summary>
        /// FriendlyWhere may be null or may throw; both become "(unknown)" so that building an
        /// error message cannot itself fail.
        /// </summary>
        private static string SafeWhere(IProblem problem)
        {
            try { return problem.FriendlyWhere ?? "(unknown)"; }
            catch (Exception) { return "(unknown)"; }
        }
    }
}
