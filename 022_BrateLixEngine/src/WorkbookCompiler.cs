/*
 * Compiles a model file into a workbook without a UI and captures the series values, period labels
 * and warnings from that same build. The most recent results are kept in a small static cache
 * shared across calls. CompileAndCapture loads and validates the project and stops with a
 * CompileFailed error on any critical problem. It then builds the workbook, groups the built
 * series by name and stores the result through Cache. TryGetCached returns a stored result only
 * while the model file's full path, size and last-write time still match.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;
using ModelMaker;
using FenbeRo;

namespace BrateLix.Engine
{
    /// <summary>The compiled model's numbers plus metadata. ByName groups the
    /// series of each item by name.</summary>
    internal sealed class CompiledValues
    {
        public string WorkbookPath;
        public string[] PeriodLabels;
        /// <summary>
        /// Keys ignore case, and one name can map to several series.
        /// </summary>
        public Dictionary<string, List<HeadlessSeries>> ByName;
        /// <summary>
        /// Holds a copy of the warnings taken at the end of the compile.
        /// </summary>
        public List<string> Warnings;
    }

    /// <summary>
    /// Compiles a model headlessly (ModelMaker.HeadlessWorkbookBuilder), so
    /// values, warnings and periods come from the same compile.
    /// </summary>
    internal static class WorkbookCompiler
    {
        // Tiny cache keyed on model file identity + size + mtime.
        private sealed class CacheEntry
        {
            public DateTime LastWriteUtc;
            public long Length;
            public CompiledValues Values;
        }

        /// <summary>
        /// Keys are full paths compared without regard to case, so paths that differ only in case
        /// share one entry.
        /// </summary>
        private static readonly Dictionary<string, CacheEntry> _cache =
            new Dictionary<string, CacheEntry>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Holds keys in insertion order. Index 0 is the oldest entry and is evicted first.
        /// </summary>
        private static readonly List<string> _cacheOrder = new List<string>();
        private const int CacheCapacity = 2;

        /// <summary>
        /// A hit needs the same full path plus an identical last-write time and length. Any change
        /// to the file makes the lookup miss but leaves the stale entry in place until Cache
        /// overwrites or evicts it.
        /// </summary>
        public static bool TryGetCached(string modelPath, out CompiledValues values)
        {
            values = null;
            var fileName = new FileInfo(modelPath);
            CacheEntry entry;
            if (_cache.TryGetValue(fileName.FullName, out entry)
                && entry.LastWriteUtc == fileName.LastWriteTimeUtc
                && entry.Length == fileName.Length)
            {
                values = entry.Values;
                return true;
            }
            return false;
        }

        public static void Cache(string modelPath, CompiledValues values)
        {
            var fileName = new FileInfo(modelPath);
            string key = fileName.FullName;
            // Eviction is first-in-first-out and is triggered only by a new key. Re-caching a key
            // keeps its original position: with A and B cached, caching C drops A, while caching B
            // again drops nothing.
            if (_cacheOrder.Count >= CacheCapacity && !_cache.ContainsKey(key))
            {
                _cache.Remove(_cacheOrder[0]);
                _cacheOrder.RemoveAt(0);
            }
            if (!_cache.ContainsKey(key))
            {
                _cacheOrder.Add(key);
            }
            // Size and time are read now, after the build, so they describe the file as it is at
            // caching time.
            _cache[key] = new CacheEntry
            {
                LastWriteUtc = fileName.LastWriteTimeUtc,
                Length = fileName.Length,
                Values = values,
            };
        }

        /// <summary>Pre-compile validation, headless build, and warning capture.</summary>
        public static CompiledValues CompileAndCapture(
            string modelPath, string outputPath, List<string> warnings)
        {
            ObxDocument doc;
            IProject project = ProjectLoader.LoadCore(modelPath, warnings, out doc);

            List<IProblem> validationProblems;
            // Any exception thrown by validation is wrapped as CompileFailed, with the full
            // exception text kept as the detail.
            try
            {
                validationProblems = HeadlessValidator.Validate(project, warnings);
            }
            catch (Exception ex)
            {
                throw new CalmetoEngineException(ErrorCode.CompileFailed,
                    "pre-compile validation failed: " + ex.Message, ex.ToString());
            }

            var criticals = validationProblems
                .Where(p => p.Severity == Severity.Critical)
                .ToList();
            // The message names only the first critical problem, while the detail lists every
            // critical problem, one per line.
            if (criticals.Count > 0)
            {
                IProblem first = criticals[0];
                throw new CalmetoEngineException(ErrorCode.CompileFailed,
                    "the model has critical validation errors: " + first.Message + " @ " + SafeWhere(first),
                    string.Join("\n", criticals.Select(p => "critical: " + p.Message + " @ " + SafeWhere(p))));
            }

            // Error-severity problems don't stop the build and are recorded as warnings instead.
            // Problems of any severity other than Critical or Error are not reported here.
            foreach (IProblem p in validationProblems.Where(p => p.Severity == Severity.Error))
            {
                warnings.Add("validation error (build continued): " + p.Message + " @ " + SafeWhere(p));
            }

            // Read before the build so that a warning about the missing table sheet can be added
            // afterwards.
            bool wantedTable = ModelMakerOptions.PowerBITable;

            HeadlessBuildResult build;
            try
            {
                build = HeadlessWorkbookBuilder.BuildWorkbook(project, outputPath, false);
            }
            catch (CalmetoEngineException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new CalmetoEngineException(ErrorCode.CompileFailed,
                    "workbook build failed: " + ex.Message, ex.ToString());
            }

            // A build can fail without throwing. A non-null FailureReason becomes the same
            // CompileFailed error, with no detail text.
            if (build.FailureReason != null)
            {
                throw new CalmetoEngineException(ErrorCode.CompileFailed, build.FailureReason, null);
            }

            warnings.AddRange(build.Warnings);
            warnings.Add("cell comments are not written by headless compile");
            warnings.Add("the workbook lacks Calmeto sheet properties: it opens fine in Excel but is not round-trippable by the Calmeto add-in/ExcelEditor");
            if (build.OptimisationMacroNeeded)
            {
                warnings.Add("the model is circular: the required optimisation macro is only added by an interactive build, so circular values in this workbook may not be fully resolved — treat run_checks results with caution");
            }
            if (wantedTable)
            {
                warnings.Add("the PowerBI table sheet is not generated by headless compile");
            }

            // Series are grouped by name without regard to case and keep their build order within
            // each list.
            var byName = new Dictionary<string, List<HeadlessSeries>>(StringComparer.OrdinalIgnoreCase);
            foreach (var series in build.Series)
            {
                List<HeadlessSeries> list;
                if (!byName.TryGetValue(series.Name, out list))
                {
                    list = new List<HeadlessSeries>();
                    byName[series.Name] = list;
                }
                list.Add(series);
            }

            var result = new CompiledValues
            {
                WorkbookPath = build.WorkbookPath,
                PeriodLabels = build.PeriodLabels,
                ByName = byName,
                Warnings = new List<string>(warnings),
            };
            // Only a compile that gets this far is cached. Every failure path throws earlier and
            // leaves the cache unchanged.
            Cache(modelPath, result);
            return result;
        }

        /// <summary>
        /// Reading FriendlyWhere may throw or return null. Both cases fall back to "(unknown)", so
        /// building an error message cannot fail here.
        /// </summary>
        private static string SafeWhere(IProblem problem)
        {
            try { return problem.FriendlyWhere ?? "(unknown)"; }
            catch (Exception) { return "(unknown)"; }
        }
    }
}
