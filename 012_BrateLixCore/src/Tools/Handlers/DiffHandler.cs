using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    // diff_models: what changed between two saved models.
    //
    // Everything is matched by item NAME, never by row position - adding an
    // item in a text editor shifts every later row, and a line-for-line diff
    // turns that into hundreds of meaningless "changes" while hiding the one
    // that matters.
    public static class DiffHandler
    {
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string pathA = Args.RequiredString(args, "model_path_a");
            string pathB = Args.RequiredString(args, "model_path_b");
            // Optional: scope to one section instead of reporting the whole
            // model.
            string section = Args.OptionalString(args, "section");
            // Values are compared only on request because it means reading both models' series
            // through the engine, which costs more than the structural diff.
            bool includeValues = Args.OptionalBool(args, "include_values");
            // Optional: besides checks and alerts, also compare the values of
            // these named items.
            List<string> valueNames = Args.OptionalStringList(args, "value_names")
                                      ?? new List<string>();
            // The tolerance is an absolute gap per period, not a relative one. With 1e-06,
            // 100.0000005 against 100.000001 is unchanged, while 0.5 against 0.6 is changed.
            double tolerance = Args.OptionalDouble(args, "tolerance", 1e-06);

            ModelSnapshot snapshotA = engine.LoadModel(pathA);
            ModelSnapshot snapshotB = engine.LoadModel(pathB);
            List<ItemDto> itemsA = snapshotA.Items ?? new List<ItemDto>();
            List<ItemDto> itemsB = snapshotB.Items ?? new List<ItemDto>();
            Dictionary<string, ItemDto> mapA = ToNameMap(itemsA);
            Dictionary<string, ItemDto> mapB = ToNameMap(itemsB);

            // Every name in either model, first-occurrence order: model A's
            // items in their order, followed by anything only in model B. That
            // keeps "a" the "before" model throughout - changed/removed come
            // out in a's order, added in b's.
            var allNames = new List<string>();
            // Ordinal, like every name map here, so names differing only in case count as
            // different items.
            var seen = new HashSet<string>(StringComparer.Ordinal);
            foreach (string name in mapA.Keys.Concat(mapB.Keys))
                if (seen.Add(name))
                    allNames.Add(name);

            // Bucket per section path, created lazily the first time an item in
            // that path differs.
            var groups = new Dictionary<string, SectionDiffDto>();
            var groupOrder = new List<string>();

            foreach (string name in allNames)
            {
                // A null result from either lookup means that side lacks the name; at least one
                // side is always non-null because the name came from one of the maps.
                mapA.TryGetValue(name, out ItemDto? itemA);
                mapB.TryGetValue(name, out ItemDto? itemB);

                // Items outside the section filter are skipped.
                if (!((itemA is not null && SectionFilter.Matches(itemA.SectionPath, section))
                      || (itemB is not null && SectionFilter.Matches(itemB.SectionPath, section))))
                    continue;

                if (itemA is null)
                {
                    // The added item is grouped under B's path, the only one it has.
                    GetOrCreateGroup(groups, groupOrder, itemB!.SectionPath).Added.Add(name);
                    continue;
                }

                if (itemB is null)
                {
                    // The removed item is grouped under A's path, since B has none.
                    GetOrCreateGroup(groups, groupOrder, itemA.SectionPath).Removed.Add(name);
                    continue;
                }

                // In both models. A real difference might be BOTH a move and
                // some field changes; pick ONE bucket, not two - collecting
                // conditions would double-record the same difference.
                if (!string.Equals(itemA.SectionPath, itemB.SectionPath, StringComparison.Ordinal))
                {
                    // Moved is recorded under the destination path, and field changes on a moved
                    // item are not reported.
                    GetOrCreateGroup(groups, groupOrder, itemB.SectionPath).Moved.Add(
                        new MovedItemDto { Name = name, From = itemA.SectionPath, To = itemB.SectionPath });
                    continue;
                }

                List<ChangedItemDto> changes = CompareItem(itemA, itemB);
                // An item that is identical on both sides creates no group, so a section with no
                // differences never appears.
                if (changes.Count == 0) continue;

                SectionDiffDto modified = GetOrCreateGroup(groups, groupOrder, itemB.SectionPath);
                foreach (ChangedItemDto fieldChange in changes)
                {
                    fieldChange.Name = name;
                    modified.Changed.Add(fieldChange);
                }
            }

            // Grouped by the path the item is at NOW (the after model); a
            // removed item therefore appears under A's path.
            // Input order, not sorted: allNames walks model A first then B's
            // strays, giving a stable, readable grouping across the two.
            var sections = new List<SectionDiffDto>();
            foreach (string key in groupOrder)
                sections.Add(groups[key]);

            // Contents-page changes are reported whatever the section filter says.
            var reportChanges = ComputeReportChanges(snapshotA.Reports, snapshotB.Reports);

            var warningsBoth = new List<string>();
            // Each side's load warnings are labelled separately so the reader can tell which file
            // produced them.
            warningsBoth.AddRange(LoadWarnings.Summarise(snapshotA.Warnings, "model A"));
            warningsBoth.AddRange(LoadWarnings.Summarise(snapshotB.Warnings, "model B"));

            var result = new DiffResult
            {
                Warnings = warningsBoth,
                Sections = sections,
                ReportChanges = reportChanges
            };

            if (includeValues)
            {
                // warningsBoth is passed in so value warnings land in the same list already
                // attached to the result.
                result.ValueChanges = ComputeValueChanges(engine, pathA, pathB,
                    allNames, mapA, mapB, section, valueNames, tolerance,
                    warningsBoth);
            }

            return ToolResult.Ok(result);
        }

        /// <summary>
        /// One value_change per compared item: those named in <paramref name="valueNames"/>
        /// plus every item either model marks as a check or an alert, within the section
        /// filter. Items on both sides are compared series by series; items on one side
        /// only are reported as added or removed. A requested name neither model has gets
        /// a warning of its own. Returns null when reading either model's values failed.
        /// </summary>
        private static List<ValueChangeDto>? ComputeValueChanges(
            IOpenboxEngine engine, string modelPathA, string modelPathB,
            List<string> allNames, Dictionary<string, ItemDto> mapA, Dictionary<string, ItemDto> mapB,
            string? section, List<string> valueNames, double tolerance, List<string> warnings)
        {
            // Empty names are dropped before the missing-name warning, so a blank entry makes no
            // warning.
            var requested = new HashSet<string>(valueNames.Where(n => !string.IsNullOrEmpty(n)), StringComparer.Ordinal);
            foreach (string requestedName in requested)
                if (!mapA.ContainsKey(requestedName) && !mapB.ContainsKey(requestedName))
                    warnings.Add("include_values: '" + requestedName + "' is not an item in either model and was not compared.");

            // value_names selects WHICH items are compared; the section filter
            // still scopes the result.
            var candidates = new List<string>();
            foreach (string name in allNames)
            {
                mapA.TryGetValue(name, out ItemDto? itemA);
                mapB.TryGetValue(name, out ItemDto? itemB);

                // Outside the section: never read.
                if (!((itemA is not null && SectionFilter.Matches(itemA.SectionPath, section))
                      || (itemB is not null && SectionFilter.Matches(itemB.SectionPath, section))))
                    continue;

                if (requested.Contains(name) || IsCheckOrAlert(itemA) || IsCheckOrAlert(itemB))
                    candidates.Add(name);
            }
            // Nothing to compare gives an empty list, not null; null is kept for a failed read.
            if (candidates.Count == 0) return new List<ValueChangeDto>();

            // Only items present on BOTH sides have a series to read; one sided entries
            // become added/removed without a read at all.
            List<string> namesBoth = candidates.Where(n => mapA.ContainsKey(n) && mapB.ContainsKey(n)).ToList();

            // If A fails, B is never read; either failure nulls the whole value section, while the
            // warning already added says which side failed.
            if (!TryReadSeries(engine, modelPathA, namesBoth, "model_path_a", warnings, out Dictionary<string, List<SeriesDto>> byNameA)
                || !TryReadSeries(engine, modelPathB, namesBoth, "model_path_b", warnings, out Dictionary<string, List<SeriesDto>> byNameB))
                return null;

            int truncated = 0;
            var entries = new List<ValueChangeDto>();
            foreach (string name in candidates)
            {
                bool inA = mapA.ContainsKey(name);
                bool inB = mapB.ContainsKey(name);
                if (!inA || !inB)
                {
                    // A one-sided candidate gets no Element, because nothing was read for it.
                    entries.Add(new ValueChangeDto { Name = name, Status = inB ? "added" : "removed" });
                    continue;
                }

                byNameA.TryGetValue(name, out var listA);
                byNameB.TryGetValue(name, out var listB);
                List<string> elementKeys = ElementKeys(listA, listB);
                // A name on both sides for which the engine returned no series on either side is
                // reported once as unavailable.
                if (elementKeys.Count == 0)
                {
                    entries.Add(new ValueChangeDto { Name = name, Status = "unavailable" });
                    continue;
                }

                foreach (string elementKey in elementKeys)
                {
                    // The empty key stands for "no element", so it goes back to null in the
                    // output.
                    entries.Add(CompareSeries(name, elementKey.Length == 0 ? null : elementKey,
                        FindByElement(listA, elementKey), FindByElement(listB, elementKey), tolerance, ref truncated));
                }
            }

            if (truncated > 0)
                warnings.Add("include_values: " + truncated + " series had different period counts between the two models and were compared over the overlapping periods only.");
            return entries;
        }

        // Read one side's series, returning false rather than throwing: each
        // failure is attributed to its own parameter name in the warnings.
        private static bool TryReadSeries(IOpenboxEngine engine, string modelPath, List<string> names, string paramName, List<string> warnings, out Dictionary<string, List<SeriesDto>> byName)
        {
            byName = new Dictionary<string, List<SeriesDto>>(StringComparer.Ordinal);
            if (names.Count == 0) return true;
            try
            {
                IList<SeriesDto> series = engine.ReadValues(modelPath, null, names, "all", null) ?? new List<SeriesDto>();
                foreach (SeriesDto one in series)
                {
                    if (one is null || one.Name is null) continue;
                    if (!byName.TryGetValue(one.Name, out var list))
                    {
                        list = new List<SeriesDto>();
                        byName[one.Name] = list;
                    }
                    list.Add(one);
                }
                return true;
            }
            catch (OpenboxEngineException ex)
            {
                warnings.Add("include_values: could not read values for " + paramName + " (" + ErrorCodes.ToWireString(ex.Code) + "): " + ex.Message);
                return false;
            }
        }

        private static ValueChangeDto CompareSeries(string name, string? element, SeriesDto? a, SeriesDto? b, double tolerance, ref int truncated)
        {
            var result = new ValueChangeDto { Name = name, Element = element };
            if (a is null || b is null)
            {
                // Only one side has this element: added when B has it, removed when A has it.
                result.Status = a is null ? "added" : "removed";
                return result;
            }

            List<double?> valuesA = a.Values ?? new List<double?>();
            List<double?> valuesB = b.Values ?? new List<double?>();
            // Different period counts: compare the overlapping periods rather
            // than invent values, and count it so a warning can say so.
            if (valuesA.Count != valuesB.Count) truncated++;
            int count = Math.Min(valuesA.Count, valuesB.Count);
            // Both sides are empty over the overlap, so there is nothing to compare.
            if (count == 0)
            {
                result.Status = "unavailable";
                return result;
            }

            double? maxDelta = null;
            int firstChanged = -1;
            for (int i = 0; i < count; i++)
            {
                double? vA = valuesA[i];
                double? vB = valuesB[i];
                string? eA = SeriesCells.ErrorAt(a, i);
                string? eB = SeriesCells.ErrorAt(b, i);
                string? tA = SeriesCells.TextAt(a, i);
                string? tB = SeriesCells.TextAt(b, i);

                // Error cells take precedence over text cells, and text cells over numbers. A cell
                // with an error on either side is judged only on its error strings, never on its
                // number.
                if (eA is not null || eB is not null)
                {
                    if (!string.Equals(eA, eB, StringComparison.Ordinal) && firstChanged < 0) firstChanged = i;
                }
                else if (tA is not null || tB is not null)
                {
                    if (!string.Equals(tA, tB, StringComparison.Ordinal) && firstChanged < 0) firstChanged = i;
                }
                else if (vA.HasValue && vB.HasValue)
                {
                    double delta = Math.Abs(vA.Value - vB.Value);
                    // maxDelta covers every numeric period, not only those up to the first change,
                    // so it can come from a later period.
                    if (maxDelta is null || delta > maxDelta.Value) maxDelta = delta;
                    if (delta > tolerance && firstChanged < 0) firstChanged = i;
                }
                else if (vA.HasValue != vB.HasValue && firstChanged < 0)
                {
                    firstChanged = i;
                }
            }

            result.MaxAbsDelta = maxDelta;
            if (firstChanged < 0)
            {
                result.Status = "unchanged";
                return result;
            }

            result.Status = "changed";
            // B's period label is preferred, with A's as the fallback when B's labels are missing
            // or shorter.
            result.FirstChangedPeriod = PeriodLabel(b, firstChanged) ?? PeriodLabel(a, firstChanged);
            result.Before = valuesA[firstChanged];
            result.After = valuesB[firstChanged];
            result.BeforeError = SeriesCells.ErrorAt(a, firstChanged);
            result.AfterError = SeriesCells.ErrorAt(b, firstChanged);
            result.BeforeText = SeriesCells.TextAt(a, firstChanged);
            result.AfterText = SeriesCells.TextAt(b, firstChanged);
            return result;
        }

        /// <summary>
        /// Distinct element keys across both series lists, in first-seen order (model A's
        /// series first). A missing element counts as the empty key.
        /// </summary>
        private static List<string> ElementKeys(List<SeriesDto>? listA, List<SeriesDto>? listB)
        {
            var keys = new List<string>();
            var set = new HashSet<string>(StringComparer.Ordinal);
            var all = (listA ?? new List<SeriesDto>()).Concat(listB ?? new List<SeriesDto>());
            foreach (SeriesDto series in all)
            {
                // A null and an empty element both map to the empty key, so the two are treated as
                // the same element.
                string key = series.Element ?? string.Empty;
                if (set.Add(key)) keys.Add(key);
            }
            return keys;
        }

        private static SeriesDto? FindByElement(List<SeriesDto>? list, string elementKey)
        {
            if (list is null) return null;
            // If one side has several series for the same element, only the first one is compared.
            return list.FirstOrDefault(s => string.Equals(s.Element ?? string.Empty, elementKey, StringComparison.Ordinal));
        }

        private static string? PeriodLabel(SeriesDto? series, int index)
        {
            if (series?.Periods is null || index < 0 || index >= series.Periods.Count) return null;
            return series.Periods[index];
        }

        // Checks and alerts always have their values compared; a missing Kind
        // counts as neither.
        private static bool IsCheckOrAlert(ItemDto? item)
        {
            // This matches whole Kind entries, ignoring case, not substrings: "check" matches,
            // "checks" does not.
            return item is not null && item.Kind is not null
                   && (item.Kind.Contains("check", StringComparer.OrdinalIgnoreCase)
                       || item.Kind.Contains("alert", StringComparer.OrdinalIgnoreCase));
        }

        private static Dictionary<string, ItemDto> ToNameMap(IEnumerable<ItemDto> items)
        {
            var map = new Dictionary<string, ItemDto>(StringComparer.Ordinal);
            foreach (ItemDto item in items)
            {
                // An item without a name cannot be matched and is skipped. An
                // equal name keeps the FIRST item and silently drops the second.
                if (item.Name is not null && !map.ContainsKey(item.Name))
                    map[item.Name] = item;
            }
            return map;
        }

        private static SectionDiffDto GetOrCreateGroup(Dictionary<string, SectionDiffDto> groups, List<string> order, string? sectionPath)
        {
            // A null path is keyed as the empty string, but the group keeps the original null as
            // its SectionPath.
            string key = sectionPath ?? string.Empty;
            if (!groups.TryGetValue(key, out var group))
            {
                group = new SectionDiffDto { SectionPath = sectionPath };
                groups[key] = group;
                order.Add(key);
            }
            return group;
        }

        /// <summary>
        /// Every field in which two versions of the same item differ: equation
        /// (whitespace-insensitive), units, dimensions and kind.
        /// </summary>
        private static List<ChangedItemDto> CompareItem(ItemDto itemA, ItemDto itemB)
        {
            var changes = new List<ChangedItemDto>();

            string? eqA = NormalizeEquation(itemA.Equation);
            string? eqB = NormalizeEquation(itemB.Equation);
            if (!string.Equals(eqA, eqB, StringComparison.Ordinal))
                changes.Add(new ChangedItemDto { Field = "equation", Before = itemA.Equation, After = itemB.Equation });

            // Units are compared exactly, so a change in case or spacing counts as a change.
            if (!string.Equals(itemA.Units, itemB.Units, StringComparison.Ordinal))
                changes.Add(new ChangedItemDto { Field = "units", Before = itemA.Units, After = itemB.Units });

            if (!ListEquals(itemA.Dimensions, itemB.Dimensions))
                changes.Add(new ChangedItemDto { Field = "dimensions", Before = StringifyList(itemA.Dimensions), After = StringifyList(itemB.Dimensions) });

            if (!ListEquals(itemA.Kind, itemB.Kind))
                changes.Add(new ChangedItemDto { Field = "kind", Before = StringifyList(itemA.Kind), After = StringifyList(itemB.Kind) });

            return changes;
        }

        private static string? NormalizeEquation(string? equation)
        {
            // Runs of whitespace collapse to one space and the ends are trimmed. "a +\n  b " and
            // "a + b" are therefore equal, but "a+b" is not.
            return equation is null ? null : System.Text.RegularExpressions.Regex.Replace(equation, @"\s+", " ").Trim();
        }

        private static bool ListEquals(List<string>? a, List<string>? b)
        {
            // A null list and an empty list compare as equal.
            List<string> listA = a ?? new List<string>();
            List<string> listB = b ?? new List<string>();
            // Order matters: [x, y] against [y, x] is a change.
            return listA.SequenceEqual(listB, StringComparer.Ordinal);
        }

        private static string StringifyList(List<string>? list)
        {
            return list is { Count: > 0 } ? string.Join(", ", list) : string.Empty;
        }

        /// <summary>
        /// A contents-page line added, removed, or re-marked between the two
        /// models, matched by SECTION NAME - for the same reason items are
        /// matched by name: adding a line shifts every later one.
        /// </summary>
        private static List<ReportChangeDto> ComputeReportChanges(List<ReportDto>? reportsA, List<ReportDto>? reportsB)
        {
            var changes = new List<ReportChangeDto>();
            Dictionary<string, ReportDto> mapA = ToReportMap(reportsA);
            Dictionary<string, ReportDto> mapB = ToReportMap(reportsB);

            // First occurrence wins, like ToNameMap, so a model with a repeated
            // section name compares deterministically.
            var allSections = new List<string>();
            var seen = new HashSet<string>(StringComparer.Ordinal);
            foreach (string section in mapA.Keys.Concat(mapB.Keys))
                if (seen.Add(section)) allSections.Add(section);

            foreach (string section in allSections)
            {
                mapA.TryGetValue(section, out ReportDto? reportA);
                mapB.TryGetValue(section, out ReportDto? reportB);
                Dictionary<string, string?> linesA = ToLineMap(reportA);
                Dictionary<string, string?> linesB = ToLineMap(reportB);

                var allLines = new List<string>();
                var seenLines = new HashSet<string>(StringComparer.Ordinal);
                foreach (string line in linesA.Keys.Concat(linesB.Keys))
                    if (seenLines.Add(line)) allLines.Add(line);

                foreach (string line in allLines)
                {
                    bool inA = linesA.TryGetValue(line, out string? markerA);
                    bool inB = linesB.TryGetValue(line, out string? markerB);
                    if (inA && !inB)
                    {
                        changes.Add(new ReportChangeDto { Section = section, Change = line + " removed" });
                    }
                    else if (!inA && inB)
                    {
                        changes.Add(new ReportChangeDto { Section = section, Change = line + " added" });
                    }
                    else if (!string.Equals(markerA, markerB, StringComparison.Ordinal))
                    {
                        // A missing marker concatenates as empty, so null to "*" reads "line
                        // marker →*".
                        changes.Add(new ReportChangeDto { Section = section, Change = line + " marker " + markerA + "→" + markerB });
                    }
                }
            }
            return changes;
        }

        private static Dictionary<string, ReportDto> ToReportMap(List<ReportDto>? reports)
        {
            var map = new Dictionary<string, ReportDto>(StringComparer.Ordinal);
            foreach (ReportDto report in reports ?? new List<ReportDto>())
                if (report.Section is not null && !map.ContainsKey(report.Section))
                    map[report.Section] = report;
            return map;
        }

        // First occurrence of a display name wins rather than dictionary
        // overwrite order.
        private static Dictionary<string, string?> ToLineMap(ReportDto? report)
        {
            var map = new Dictionary<string, string?>(StringComparer.Ordinal);
            if (report?.Lines is null) return map;
            foreach (ReportLineDto line in report.Lines)
                if (line.Name is not null && !map.ContainsKey(line.Name))
                    map[line.Name] = line.Marker;
            return map;
        }
    }
}
