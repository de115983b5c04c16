/*
 * Evaluates a model's check and alert items and reports each one. It loads the model once and
 * picks the check and alert items by their kinds. One ReadValues call then fetches their series
 * together with the caller's extra names, and the results are indexed by name. Each check is
 * reduced to its largest absolute value and compared with the tolerance, each alert to whether any
 * cell is nonzero or in error, and each extra name to its last filled cell. The three lists, the
 * load warnings and an overall pass flag are returned in one result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    /// <summary>
    /// run_checks: load the model, find the check and alert items from their kinds,
    /// read their series together with any extra_names in one ReadValues call,
    /// then shape the values into a pass/fail / triggered report.
    /// </summary>
    public static class RunChecksHandler
    {
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            string workbookPath = Args.OptionalString(args, "workbook_path");
            // Tolerance is an inclusive upper bound on a check's largest absolute value.
            double tolerance = Args.OptionalDouble(args, "tolerance", 1e-6);
            List<string> extraNames = Args.OptionalStringList(args, "extra_names")
                                      ?? new List<string>();

            var snapshot = engine.LoadModel(modelPath);
            var items = snapshot.Items ?? new List<ItemDto>();

            // Kind is searched as a collection of entries, each compared whole and ignoring case.
            // An item whose kinds include both words lands in both lists, and its name is
            // requested twice.
            var checkPaths = items
                .Where(i => i.Kind != null && i.Kind.Contains("check", StringComparer.OrdinalIgnoreCase))
                .ToList();
            var alertPaths = items
                .Where(i => i.Kind != null && i.Kind.Contains("alert", StringComparer.OrdinalIgnoreCase))
                .ToList();

            var warnings = LoadWarnings.Summarise(snapshot.Warnings);
            if (checkPaths.Count == 0) warnings.Add("No checks found in this model.");

            // Resolve check, alert, and the caller's extra names in one read.
            var wanted = new List<string>();
            wanted.AddRange(checkPaths.Select(i => i.Name));
            wanted.AddRange(alertPaths.Select(i => i.Name));
            wanted.AddRange(extraNames);

            var checksOut = new List<CheckValueDto>();
            var alertsOut = new List<AlertValueDto>();
            var extraOut = new List<NamedValueDto>();

            // With no checks, alerts or extra names, the engine is never asked for values and all
            // three output lists stay empty.
            if (wanted.Count > 0)
            {
                IList<SeriesDto> series = engine.ReadValues(modelPath, workbookPath, wanted,
                    /*tenor*/ "all", /*from*/ null);
                if (series == null) series = new List<SeriesDto>();

                // Series names aren't unique, so the first occurrence wins
                // rather than ToDictionary throwing.
                var byName = new Dictionary<string, SeriesDto>(StringComparer.Ordinal);
                foreach (var s in series)
                    if (s.Name != null && !byName.ContainsKey(s.Name)) byName[s.Name] = s;

                foreach (var i in checkPaths)
                {
                    // A name with no returned series leaves s null, so value is null and the check
                    // fails.
                    byName.TryGetValue(i.Name, out var s);
                    double? value = MaxAbs(s);
                    string error = SeriesCells.FirstError(s);
                    // With tolerance 1e-6 and values [0, -3e-7], MaxAbs gives 3e-7 and the check
                    // passes. Values [2e-6] give 2e-6 and the check fails, as does any cell error.
                    bool pass = (error == null) && value.HasValue && value.Value <= tolerance;
                    checksOut.Add(new CheckValueDto { Name = i.Name, Value = value, Pass = pass, Error = error });
                }

                foreach (var i in alertPaths)
                {
                    byName.TryGetValue(i.Name, out var s);
                    double? value = MaxAbs(s);
                    string error = SeriesCells.FirstError(s);
                    // NaN counts as nonzero here, so a NaN cell triggers the alert even though
                    // MaxAbs skips it.
                    bool triggered = (error != null) ||
                        (s != null && s.Values != null && s.Values.Any(v => v.HasValue && v.Value != 0.0));
                    alertsOut.Add(new AlertValueDto { Name = i.Name, Value = value, Triggered = triggered, Error = error });
                }

                foreach (string name in extraNames)
                {
                    byName.TryGetValue(name, out var s);
                    // -1 means no series or no filled cell, and then every field but Name stays
                    // null.
                    int lastIdx = LastNonEmpty(s);
                    extraOut.Add(new NamedValueDto
                    {
                        Name = name,
                        Value = lastIdx < 0 ? (double?)null : s.Values[lastIdx],
                        Error = lastIdx < 0 ? null : SeriesCells.ErrorAt(s, lastIdx),
                        Text = lastIdx < 0 ? null : SeriesCells.TextAt(s, lastIdx)
                    });
                }
            }

            // All over an empty list is true, so a model without checks reports AllPassed
            // alongside its "No checks found" warning.
            bool allPassed = checksOut.All(c => c.Pass);
            return ToolResult.Ok(new RunChecksResult
            {
                Warnings = warnings,
                Checks = checksOut,
                Alerts = alertsOut,
                Extra = extraOut,
                AllPassed = allPassed
            });
        }

        /// <summary>
        /// Null and NaN cells are skipped, so a series with no usable numbers yields null rather
        /// than zero.
        /// </summary>
        private static double? MaxAbs(SeriesDto series)
        {
            if (series == null || series.Values == null) return null;
            double? best = null;
            foreach (var v in series.Values)
            {
                if (v == null || double.IsNaN(v.Value)) continue;
                double a = Math.Abs(v.Value);
                if (!best.HasValue || a > best.Value) best = a;
            }
            return best;
        }

        private static int LastNonEmpty(SeriesDto series)
        {
            if (series == null || series.Values == null) return -1;
            for (int i = series.Values.Count - 1; i >= 0; i--)
                if (series.Values[i] != null || SeriesCells.IsText(series, i)) return i;
            return -1;
        }
    }
}
