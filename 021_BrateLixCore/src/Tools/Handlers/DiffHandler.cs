/*
 * Compares two models loaded through the engine and builds one diff result with three parts:
 * structural item changes grouped by section, report line changes, and, on request, value changes.
 * Run loads both snapshots and keys their items by name. It walks the ordered union of names and
 * files each one under a section group as added, removed, moved or changed, then compares reports
 * section by section. The value pass runs last and reuses the name maps and the union from the
 * structural pass. It appends to the same warnings list the result already holds, so its warnings
 * still reach the caller. All name matching uses ordinal, case-sensitive comparison.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    /// <summary>
    /// Implements tools/diff: a name-keyed comparison of two models' structure. It enumerates each
    /// model's items by name, then compares like-named items across the two. Items are matched by
    /// name only - no positional logic. When include_values is set it makes one read_values call per
    /// model to compare the values of checks, alerts and explicitly named items.
    /// </summary>
    public static class DiffHandler
    {
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPathA = Args.RequiredString(args, "model_path_a");
            string modelPathB = Args.RequiredString(args, "model_path_b");
            string section = Args.OptionalString(args, "section", null);
            bool includeValues = Args.OptionalBool(args, "include_values", false);
            // A missing value_names becomes an empty list, so the value pass can iterate it
            // without a null check.
            List<string> valueNames = Args.OptionalStringList(args, "value_names") ?? new List<string>();
            // The tolerance is used only by the value comparison. A period counts as changed only
            // when its absolute difference is strictly greater than this.
            double tolerance = Args.OptionalDouble(args, "tolerance", 1e-6);

            ModelSnapshot snapshotA = engine.LoadModel(modelPathA);
            ModelSnapshot snapshotB = engine.LoadModel(modelPathB);

            // A snapshot with no item list is treated as an empty model, so every item in the
            // other model is reported as added or removed.
            List<ItemDto> itemsA = snapshotA.Items ?? new List<ItemDto>();
            List<ItemDto> itemsB = snapshotB.Items ?? new List<ItemDto>();

            // If a model holds two items with the same name, only the first survives in its map,
            // so later duplicates never take part in the diff.
            Dictionary<string, ItemDto> mapA = ToNameMap(itemsA);
            Dictionary<string, ItemDto> mapB = ToNameMap(itemsB);

            // Union of names present in either model, preserving first-encounter order (A first, then B).
            List<string> allNames = new List<string>();
            HashSet<string> seen = new HashSet<string>(StringComparer.Ordinal);
            foreach (string key in mapA.Keys.Concat(mapB.Keys))
            {
                if (seen.Add(key)) allNames.Add(key);
            }

            // Section groups are created in order of first appearance of a structural change.
            Dictionary<string, SectionDiffDto> groups = new Dictionary<string, SectionDiffDto>();
            List<string> groupOrder = new List<string>();

            foreach (string name in allNames)
            {
                mapA.TryGetValue(name, out ItemDto itemA);
                mapB.TryGetValue(name, out ItemDto itemB);

                // A name is kept when the section of either side matches. An item moved into or
                // out of the filtered section is therefore still reported as a move, not dropped.
                bool sectionMatches =
                    (itemA != null && SectionFilter.Matches(itemA.SectionPath, section)) ||
                    (itemB != null && SectionFilter.Matches(itemB.SectionPath, section));

                if (!sectionMatches)
                {
                    continue;
                }

                // Every name in the union came from at least one map, so when itemA is null, itemB
                // is non-null.
                if (itemA == null)
                {
                    GetOrCreateGroup(groups, groupOrder, itemB.SectionPath).Added.Add(name);
                }
                else if (itemB == null)
                {
                    GetOrCreateGroup(groups, groupOrder, itemA.SectionPath).Removed.Add(name);
                }
                else if (!string.Equals(itemA.SectionPath, itemB.SectionPath, StringComparison.Ordinal))
                {
                    // A move is filed under the destination section. For example, an item going
                    // from "Inputs" to "Calc" appears in the "Calc" group with From "Inputs" and
                    // To "Calc".
                    GetOrCreateGroup(groups, groupOrder, itemB.SectionPath).Moved.Add(new MovedItemDto
                    {
                        Name = name,
                        From = itemA.SectionPath,
                        To = itemB.SectionPath
                    });
                }
                else
                {
                    // Same name, same section: compare the structural attributes.
                    List<ChangedItemDto> changes = CompareItem(itemA, itemB);
                    if (changes.Count > 0)
                    {
                        // A group is created only once a real change exists, so sections with no
                        // differences never appear in the output.
                        SectionDiffDto group = GetOrCreateGroup(groups, groupOrder, itemB.SectionPath);
                        foreach (ChangedItemDto change in changes)
                        {
                            // CompareItem leaves Name unset on its entries, so it is filled in
                            // here for each one.
                            change.Name = name;
                            group.Changed.Add(change);
                        }
                    }
                }
            }

            // Groups are emitted in groupOrder, the order in which changes were first found, not
            // in dictionary enumeration order.
            List<SectionDiffDto> sections = new List<SectionDiffDto>();
            foreach (string path in groupOrder)
            {
                sections.Add(groups[path]);
            }

            // Reports are compared in full, regardless of the section filter.
            List<ReportChangeDto> reportChanges = ComputeReportChanges(snapshotA.Reports, snapshotB.Reports);

            List<string> warnings = new List<string>();
            // Warnings from model A come first, then those from model B.
            warnings.AddRange(snapshotA.Warnings ?? new List<string>());
            warnings.AddRange(snapshotB.Warnings ?? new List<string>());

            DiffResult result = new DiffResult
            {
                Warnings = warnings,
                Sections = sections,
                ReportChanges = reportChanges
            };
            // When include_values is off, ValueChanges is never assigned. When it is on, it can
            // still come back null if a value read failed.
            if (includeValues)
            {
                // Failures here are folded into warnings rather than failing the whole diff: the
                // structural comparison has already succeeded.
                result.ValueChanges = ComputeValueChanges(engine, modelPathA, modelPathB, allNames, mapA, mapB,
                    section, valueNames, tolerance, warnings);
            }
            return ToolResult.Ok(result);
        }

        /// <summary>
        /// The value comparison step behind include_values. One read_values call per model reads the
        /// values of every check and alert in the union, plus any item named explicitly in value_names.
        /// Series are matched by name and element. Items that exist in only one model are reported as
        /// added/removed; every other item's period-by-period values are compared.
        /// Returns null if the read of either model fails (a warning is added), which the caller treats
        /// as "value comparison unavailable" rather than as a failed diff.
        /// </summary>
        private static List<ValueChangeDto> ComputeValueChanges(
            IOpenboxEngine engine,
            string modelPathA,
            string modelPathB,
            List<string> allNames,
            Dictionary<string, ItemDto> mapA,
            Dictionary<string, ItemDto> mapB,
            string section,
            List<string> valueNames,
            double tolerance,
            List<string> warnings)
        {
            // Null and empty names are dropped, and the set removes duplicates, so each explicit
            // name is considered once.
            HashSet<string> explicitNames = new HashSet<string>(
                valueNames.Where(n => !string.IsNullOrEmpty(n)), StringComparer.Ordinal);

            foreach (string name in explicitNames)
            {
                // An unknown name only adds a warning. The diff continues with the remaining
                // names.
                if (!mapA.ContainsKey(name) && !mapB.ContainsKey(name))
                {
                    warnings.Add("include_values: '" + name + "' is not an item in either model and was not compared.");
                }
            }

            // The candidates come from the union of both models, restricted to sections - so a check
            // that exists only in A still gets a value_changes row, reported as 'removed'.
            List<string> candidates = new List<string>();
            foreach (string name in allNames)
            {
                mapA.TryGetValue(name, out ItemDto itemA);
                mapB.TryGetValue(name, out ItemDto itemB);

                bool sectionMatches =
                    (itemA != null && SectionFilter.Matches(itemA.SectionPath, section)) ||
                    (itemB != null && SectionFilter.Matches(itemB.SectionPath, section));

                // An explicitly named item must still pass the section filter. An item qualifies
                // as a check or alert if either model's version has that kind.
                if (sectionMatches && (explicitNames.Contains(name) || IsCheckOrAlert(itemA) || IsCheckOrAlert(itemB)))
                {
                    candidates.Add(name);
                }
            }

            // When there are no candidates, an empty list is returned without calling the engine.
            // This is distinct from null, which means a read failed.
            if (candidates.Count == 0)
            {
                return new List<ValueChangeDto>();
            }

            // Only names present in both models need values. Added and removed rows are built
            // without reading anything.
            List<string> commonNames = candidates.Where(n => mapA.ContainsKey(n) && mapB.ContainsKey(n)).ToList();

            // The || short-circuits, so if model A's read fails, model B is never read and only
            // one warning is added. An empty commonNames list makes both calls succeed without
            // touching the engine.
            if (!TryReadSeries(engine, modelPathA, commonNames, "model_path_a", warnings, out Dictionary<string, List<SeriesDto>> seriesA) ||
                !TryReadSeries(engine, modelPathB, commonNames, "model_path_b", warnings, out Dictionary<string, List<SeriesDto>> seriesB))
            {
                return null;
            }

            // Counts mismatched-length series across all items, so that a single summary warning
            // can be written at the end.
            int truncated = 0;
            List<ValueChangeDto> rows = new List<ValueChangeDto>();

            foreach (string name in candidates)
            {
                bool inA = mapA.ContainsKey(name);
                bool inB = mapB.ContainsKey(name);
                if (!inA || !inB)
                {
                    // For example, a check present only in B gets the row { Name, Status "added" }
                    // with no element or values.
                    rows.Add(new ValueChangeDto { Name = name, Status = inB ? "added" : "removed" });
                    continue;
                }

                // A name the engine returned no series for leaves its list null. ElementKeys and
                // FindByElement both accept null lists.
                seriesA.TryGetValue(name, out List<SeriesDto> listA);
                seriesB.TryGetValue(name, out List<SeriesDto> listB);

                // A multidimensional item carries one series per cell; pair them up by element so an
                // unchanged cell cannot mask a changed one.
                List<string> keys = ElementKeys(listA, listB);
                // Neither model returned any series for this item, so there is nothing to pair up.
                if (keys.Count == 0)
                {
                    rows.Add(new ValueChangeDto { Name = name, Status = "unavailable" });
                    continue;
                }

                foreach (string key in keys)
                {
                    // The empty key stands for a scalar series and goes back to a null Element.
                    // For example, if A has series for elements "East" and "West" and B has only
                    // "East", the keys are East and West, and the West row comes out "removed".
                    rows.Add(CompareSeries(name, key.Length == 0 ? null : key,
                        FindByElement(listA, key), FindByElement(listB, key), tolerance, ref truncated));
                }
            }

            if (truncated > 0)
            {
                warnings.Add("include_values: " + truncated +
                             " series had different period counts between the two models and were compared " +
                             "over the overlapping periods only.");
            }

            // Rows follow candidate order, which is union order, and within one item they follow
            // element-key order.
            return rows;
        }

        /// <summary>
        /// Reads all periods of the given items from one model and groups the returned series by name.
        /// Returns false (and a warning) when the engine rejects the read, so the caller can report the
        /// value comparison as unavailable instead of failing the whole diff.
        /// </summary>
        private static bool TryReadSeries(
            IOpenboxEngine engine,
            string modelPath,
            List<string> names,
            string paramName,
            List<string> warnings,
            out Dictionary<string, List<SeriesDto>> byName)
        {
            byName = new Dictionary<string, List<SeriesDto>>(StringComparer.Ordinal);
            // No engine call is made for an empty name list. The output map is already assigned,
            // so callers can use it either way.
            if (names.Count == 0)
            {
                return true;
            }

            IList<SeriesDto> series;
            try
            {
                // Reads every period with no workbook and no element filter. A null result is
                // treated as an empty set of series.
                series = engine.ReadValues(modelPath, null, names, "all", null) ?? new List<SeriesDto>();
            }
            catch (OpenboxEngineException ex)
            {
                warnings.Add("include_values: could not read values for " + paramName + " (" +
                             ErrorCodes.ToWireString(ex.Code) + "): " + ex.Message);
                return false;
            }

            foreach (SeriesDto s in series)
            {
                // Series with no name cannot be matched to an item, so they are skipped.
                if (s == null || s.Name == null) continue;
                // One item can return several series, one per element, so each name maps to a
                // list.
                if (!byName.TryGetValue(s.Name, out List<SeriesDto> list))
                {
                    list = new List<SeriesDto>();
                    byName[s.Name] = list;
                }
                list.Add(s);
            }
            return true;
        }

        /// <summary>
        /// Builds one value row for a single element of one item. The status is "added" or
        /// "removed" when one side is missing, "unavailable" when there are no overlapping periods,
        /// and "unchanged" when no period changed. Otherwise it is "changed", and the row reports
        /// the first changed period.
        /// </summary>
        private static ValueChangeDto CompareSeries(
            string name, string element, SeriesDto a, SeriesDto b, double tolerance, ref int truncated)
        {
            ValueChangeDto row = new ValueChangeDto { Name = name, Element = element };

            if (a == null || b == null)
            {
                row.Status = a == null ? "added" : "removed";
                return row;
            }

            List<double?> valuesA = a.Values ?? new List<double?>();
            List<double?> valuesB = b.Values ?? new List<double?>();
            // A length mismatch is counted but does not stop the comparison, which runs over the
            // shared prefix of periods.
            if (valuesA.Count != valuesB.Count)
            {
                truncated++;
            }
            int count = Math.Min(valuesA.Count, valuesB.Count);
            if (count == 0)
            {
                row.Status = "unavailable";
                return row;
            }

            // maxAbsDelta covers only periods where both sides have a value, including differences
            // within tolerance. It stays null if no period has both.
            double? maxAbsDelta = null;
            int firstChanged = -1;
            for (int i = 0; i < count; i++)
            {
                double? va = valuesA[i];
                double? vb = valuesB[i];
                if (va.HasValue && vb.HasValue)
                {
                    // For example, with tolerance 1e-6, A = [1.0, 2.0, 3.0] and B = [1.0,
                    // 2.0000001, 3.5] give deltas of 0, 1e-7 and 0.5. firstChanged is 2,
                    // maxAbsDelta is 0.5, Before is 3.0 and After is 3.5.
                    double delta = Math.Abs(va.Value - vb.Value);
                    if (!maxAbsDelta.HasValue || delta > maxAbsDelta.Value)
                    {
                        maxAbsDelta = delta;
                    }
                    // Only the first changed index is recorded. Later changes still update
                    // maxAbsDelta, but not the reported period.
                    if (delta > tolerance && firstChanged < 0)
                    {
                        firstChanged = i;
                    }
                }
                else if (va.HasValue != vb.HasValue && firstChanged < 0)
                {
                    // A value that appeared or disappeared is a change even though there is no
                    // magnitude to report.
                    firstChanged = i;
                }
            }
            // Set even for unchanged rows, so a caller can see how close the values were.
            row.MaxAbsDelta = maxAbsDelta;

            if (firstChanged < 0)
            {
                row.Status = "unchanged";
                return row;
            }

            row.Status = "changed";
            // Takes the label from B's periods and falls back to A. The result is null if neither
            // side has a label at that index.
            row.FirstChangedPeriod = PeriodLabel(b, firstChanged) ?? PeriodLabel(a, firstChanged);
            row.Before = valuesA[firstChanged];
            row.After = valuesB[firstChanged];
            return row;
        }

        /// <summary>Distinct element keys across two models' series for one item; "" is its single scalar series.</summary>
        private static List<string> ElementKeys(List<SeriesDto> listA, List<SeriesDto> listB)
        {
            List<string> keys = new List<string>();
            HashSet<string> seen = new HashSet<string>(StringComparer.Ordinal);
            foreach (SeriesDto s in (listA ?? new List<SeriesDto>()).Concat(listB ?? new List<SeriesDto>()))
            {
                // A null element is keyed as "", so a scalar series in one model pairs with a
                // scalar series in the other.
                string key = s.Element ?? string.Empty;
                if (seen.Add(key))
                {
                    keys.Add(key);
                }
            }
            return keys;
        }

        private static SeriesDto FindByElement(List<SeriesDto> list, string elementKey)
        {
            if (list == null) return null;
            // Returns the first series with that element. Any further series with the same element
            // are ignored.
            return list.FirstOrDefault(s => string.Equals(s.Element ?? string.Empty, elementKey, StringComparison.Ordinal));
        }

        private static string PeriodLabel(SeriesDto series, int index)
        {
            // Returns null when the series has no labels or fewer labels than values, instead of
            // indexing out of range.
            if (series == null || series.Periods == null || index < 0 || index >= series.Periods.Count) return null;
            return series.Periods[index];
        }

        /// <summary>
        /// Only checks (and alerts) get a value comparison by default.
        /// </summary>
        private static bool IsCheckOrAlert(ItemDto item)
        {
            if (item == null || item.Kind == null) return false;
            // Kind is a list, so this is an exact, case-insensitive match on an element, not a
            // substring test. "Check" matches, but "checksum" does not.
            return item.Kind.Contains("check", StringComparer.OrdinalIgnoreCase) ||
                   item.Kind.Contains("alert", StringComparer.OrdinalIgnoreCase);
        }

        private static Dictionary<string, ItemDto> ToNameMap(IEnumerable<ItemDto> items)
        {
            Dictionary<string, ItemDto> map = new Dictionary<string, ItemDto>(StringComparer.Ordinal);
            foreach (ItemDto item in items)
            {
                // Items with a null name are skipped, and the first item with a given name wins.
                if (item.Name != null && !map.ContainsKey(item.Name))
                {
                    map[item.Name] = item;
                }
            }
            return map;
        }

        private static SectionDiffDto GetOrCreateGroup(
            Dictionary<string, SectionDiffDto> groups, List<string> order, string sectionPath)
        {
            // Null and "" share one group key. The group keeps the SectionPath of whichever change
            // created it.
            string key = sectionPath ?? string.Empty;

            if (!groups.TryGetValue(key, out SectionDiffDto group))
            {
                group = new SectionDiffDto { SectionPath = sectionPath };
                groups[key] = group;
                order.Add(key);
            }
            return group;
        }

        /// <summary>
        /// Compares equation, units, dimensions and kind in that fixed order, one entry per
        /// differing field. Name is left for the caller to fill in.
        /// </summary>
        private static List<ChangedItemDto> CompareItem(ItemDto itemA, ItemDto itemB)
        {
            List<ChangedItemDto> changes = new List<ChangedItemDto>();

            // Whitespace runs collapse to one space and the ends are trimmed. "A  +\n B" and "A +
            // B" are equal, but "A+B" still differs from "A + B". Before and After report the raw
            // text.
            string equationA = NormalizeEquation(itemA.Equation);
            string equationB = NormalizeEquation(itemB.Equation);
            if (!string.Equals(equationA, equationB, StringComparison.Ordinal))
            {
                changes.Add(new ChangedItemDto { Field = "equation", Before = itemA.Equation, After = itemB.Equation });
            }

            // Units compare exactly, so a case difference counts as a change.
            if (!string.Equals(itemA.Units, itemB.Units, StringComparison.Ordinal))
            {
                changes.Add(new ChangedItemDto { Field = "units", Before = itemA.Units, After = itemB.Units });
            }

            // A null list equals an empty one, but order matters: [x, y] and [y, x] are reported
            // as different.
            if (!ListEquals(itemA.Dimensions, itemB.Dimensions))
            {
                changes.Add(new ChangedItemDto
                {
                    Field = "dimensions",
                    Before = StringifyList(itemA.Dimensions),
                    After = StringifyList(itemB.Dimensions)
                });
            }

            if (!ListEquals(itemA.Kind, itemB.Kind))
            {
                changes.Add(new ChangedItemDto
                {
                    Field = "kind",
                    Before = StringifyList(itemA.Kind),
                    After = StringifyList(itemB.Kind)
                });
            }

            return changes;
        }

        private static string NormalizeEquation(string equation)
        {
            // A null equation stays null, so null versus "" is reported as an equation change.
            if (equation == null) return null;
            return Regex.Replace(equation, @"\s+", " ").Trim();
        }

        private static bool ListEquals(List<string> a, List<string> b)
        {
            List<string> left = a ?? new List<string>();
            List<string> right = b ?? new List<string>();
            return left.SequenceEqual(right, StringComparer.Ordinal);
        }

        private static string StringifyList(List<string> list)
        {
            // Null and empty lists both print as "", matching how ListEquals treats them as equal.
            return (list == null || list.Count == 0) ? string.Empty : string.Join(", ", list);
        }

        /// <summary>
        /// Reports are keyed by section and then by line name, and only line presence and markers
        /// are compared. For example, a line "Total" whose marker goes from "A" to "B" yields
        /// "Total marker A→B".
        /// </summary>
        private static List<ReportChangeDto> ComputeReportChanges(
            List<ReportDto> reportsA, List<ReportDto> reportsB)
        {
            List<ReportChangeDto> changes = new List<ReportChangeDto>();

            Dictionary<string, ReportDto> mapA = ToReportMap(reportsA);
            Dictionary<string, ReportDto> mapB = ToReportMap(reportsB);

            // Sections from A come first, then sections found only in B.
            List<string> sectionOrder = new List<string>();
            HashSet<string> seenSections = new HashSet<string>(StringComparer.Ordinal);
            foreach (string key in mapA.Keys.Concat(mapB.Keys))
            {
                if (seenSections.Add(key)) sectionOrder.Add(key);
            }

            foreach (string section in sectionOrder)
            {
                mapA.TryGetValue(section, out ReportDto reportA);
                mapB.TryGetValue(section, out ReportDto reportB);

                Dictionary<string, string> linesA = ToLineMap(reportA);
                Dictionary<string, string> linesB = ToLineMap(reportB);

                List<string> lineOrder = new List<string>();
                HashSet<string> seenLines = new HashSet<string>(StringComparer.Ordinal);
                foreach (string key in linesA.Keys.Concat(linesB.Keys))
                {
                    if (seenLines.Add(key)) lineOrder.Add(key);
                }

                foreach (string line in lineOrder)
                {
                    bool inA = linesA.TryGetValue(line, out string markerA);
                    bool inB = linesB.TryGetValue(line, out string markerB);

                    if (inA && !inB)
                    {
                        // Line present only in A.
                        changes.Add(new ReportChangeDto { Section = section, Change = line + " removed" });
                    }
                    else if (!inA && inB)
                    {
                        changes.Add(new ReportChangeDto { Section = section, Change = line + " added" });
                    }
                    else if (!string.Equals(markerA, markerB, StringComparison.Ordinal))
                    {
                        changes.Add(new ReportChangeDto
                        {
                            Section = section,
                            Change = line + " marker " + markerA + "→" + markerB
                        });
                    }
                }
            }

            return changes;
        }

        private static Dictionary<string, ReportDto> ToReportMap(List<ReportDto> reports)
        {
            Dictionary<string, ReportDto> map = new Dictionary<string, ReportDto>(StringComparer.Ordinal);
            // A null report list is treated as empty. When two reports share a section, the first
            // one wins.
            foreach (ReportDto report in reports ?? new List<ReportDto>())
            {
                if (report.Section != null && !map.ContainsKey(report.Section))
                {
                    map[report.Section] = report;
                }
            }
            return map;
        }

        private static Dictionary<string, string> ToLineMap(ReportDto report)
        {
            Dictionary<string, string> map = new Dictionary<string, string>(StringComparer.Ordinal);
            // A section present in only one model gets an empty map here, so every line of the
            // other side is listed as added or removed.
            if (report == null || report.Lines == null) return map;

            foreach (ReportLineDto line in report.Lines)
            {
                if (line.Name != null && !map.ContainsKey(line.Name))
                {
                    map[line.Name] = line.Marker;
                }
            }
            return map;
        }
    }
}
