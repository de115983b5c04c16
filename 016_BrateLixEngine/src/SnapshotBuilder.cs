/*
 * Turns a live project into a ModelSnapshot of wire DTOs. Problems are mapped first and indexed by
 * node, and the sum-of-above links are read once from the reports; both are then used as each
 * top-level group is walked recursively into a sheet, its flattened sections and their items. The
 * caller's warnings list is shared along the way: value truncation and missing constancy both
 * append to it, and the snapshot takes a copy only after all additions. Reports and model
 * timing/dimension info are built straight from the project, independent of the walk.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using BrateLix.Core.Dto;
using FenbeRo;
using ModelMaker;
using ModelMaker.Models;

namespace BrateLix.Engine
{
    /// <summary>Maps the engine's live project model to the wire DTOs.</summary>
    internal static class SnapshotBuilder
    {
        /// <summary>
        /// Cap on kept element combinations per item in BuildItemValues. It is checked before a
        /// combination is added, so at most 512 are kept, and combinations skipped as all-empty do
        /// not count toward it.
        /// </summary>
        private const int MaxValueCombosPerItem = 512;

        /// <summary>
        /// constancy may be null, in which case every non-input, non-placeholder item ends up with
        /// an unknown is_constant. The warnings list passed in is added to, not replaced.
        /// </summary>
        public static ModelSnapshot Build(IProject project, List<IProblem> problems, List<string> warnings, string encoding,
            FormulaConstancy constancy)
        {
            // Problems are indexed by node before the walk because BuildItem looks each item up
            // here; an item with no entry gets an empty list.
            Dictionary<IEquationNode, List<ProblemDto>> problemsByNode;
            var problemDtos = BuildProblems(problems, out problemsByNode);

            var sheets = new List<SheetDto>();
            var items = new List<ItemDto>();

            // Built over every equation node before any group is walked. A row above a total is
            // usually reached before the total itself, and it already needs DependentsByName to
            // list that total.
            var sumLinks = BuildSumOfAboveLinks(project);
            var unknownConstancy = new List<string>();
            // One writer instance serves every item's markup; ItemMarkup catches its failures item
            // by item.
            var writer = new Commands.CopyFormulasCommand(project);
            // Each top-level group becomes one sheet, whose sections are that group plus all its
            // nested groups, flattened in walk order.
            foreach (var topGroup in project.TopLevelGroups)
            {
                var sections = new List<SectionDto>();
                WalkGroup(topGroup, sections, items, problemsByNode, sumLinks, constancy, unknownConstancy, writer, warnings);

                sheets.Add(new SheetDto
                {
                    Name = topGroup.Name,
                    Flags = BuildGroupFlags(topGroup),
                    Sections = sections
                });
            }

            // One combined warning rather than one per item. With 12 unknown names, the text shows
            // the first 10 and then ", ...". The reason in brackets is added only when a constancy
            // check was supplied and reports itself unavailable.
            if (unknownConstancy.Count > 0)
            {
                warnings.Add("is_constant is left out for " + unknownConstancy.Count + " calculation(s) Calmeto could not work it out for"
                    + (constancy != null && !constancy.Available ? " (" + constancy.UnavailableReason + ")" : "")
                    + ": " + string.Join(", ", unknownConstancy.Take(10)) + (unknownConstancy.Count > 10 ? ", ..." : ""));
            }

            // Warnings is a new list copied at this point, so it holds the unknown-constancy
            // warning and any truncation warnings added during the walk.
            return new ModelSnapshot
            {
                Encoding = encoding,
                Warnings = new List<string>(warnings),
                Model = BuildModelInfo(project),
                Sheets = sheets,
                Reports = BuildReports(project),
                Items = items,
                Problems = problemDtos
            };
        }

        /// <summary>
        /// Depth-first. A group's own equation items are added first, then its section, then each
        /// subgroup in child order, so a parent section always precedes its children. Order
        /// restarts at 1 in every group and counts only equation children, so order and itemCount
        /// always end equal.
        /// </summary>
        private static void WalkGroup(IGroupNode group, List<SectionDto> sections, List<ItemDto> items,
            Dictionary<IEquationNode, List<ProblemDto>> problemsByNode,
            SumOfAboveLinks sumLinks, FormulaConstancy constancy, List<string> unknownConstancy, Commands.CopyFormulasCommand writer, List<string> warnings)
        {
            int order = 0;
            int itemCount = 0;

            // Only equation children become items here, and only group children are recursed into
            // below; any other child type is passed over.
            foreach (var node in group.Children.OfType<IEquationNode>())
            {
                order++;
                itemCount++;
                items.Add(BuildItem(node, group, order, problemsByNode, sumLinks, constancy, unknownConstancy, writer, warnings));
            }

            // The section is added after the item loop so that ItemCount is already final.
            sections.Add(new SectionDto
            {
                Path = group.FullyQualifiedName,
                Flags = BuildGroupFlags(group),
                ItemCount = itemCount
            });

            foreach (var sub in group.Children.OfType<IGroupNode>())
            {
                WalkGroup(sub, sections, items, problemsByNode,
                    sumLinks, constancy, unknownConstancy, writer, warnings);
            }
        }

        /// <summary>
        /// The flags are not exclusive: a group matching several checks carries all of them, and
        /// one matching none gets an empty list.
        /// </summary>
        private static List<string> BuildGroupFlags(IGroupNode group)
        {
            var flags = new List<string>();
            if (group.IsInputsGroup) flags.Add("inputs_group");
            if (group.IsChecksGroup) flags.Add("checks_group");
            if (group.IsAlertsGroup) flags.Add("alerts_group");
            if (group.IsUnallocatedGroup) flags.Add("unallocated");
            if (group.IsTimeAndFlagsGroup) flags.Add("time_and_flags");
            if (group.IsModelConstantsGroup) flags.Add("model_constants");
            if (group.IsHistoricsSection) flags.Add("historics");
            return flags;
        }

        private static ItemDto BuildItem(IEquationNode node, IGroupNode group, int order,
            Dictionary<IEquationNode, List<ProblemDto>> problemsByNode,
            SumOfAboveLinks sumLinks, FormulaConstancy constancy, List<string> unknownConstancy, Commands.CopyFormulasCommand writer, List<string> warnings)
        {
            List<ProblemDto> itemProblems;
            // Items without problems get an empty list rather than null.
            if (!problemsByNode.TryGetValue(node, out itemProblems))
            {
                itemProblems = new List<ProblemDto>();
            }

            // A null result is recorded by name for the combined warning in Build. Kind only gets
            // "constant" when the answer is definitely true.
            bool? isConstant = ItemIsConstant(node, constancy);
            if (isConstant == null) unknownConstancy.Add(node.Name);

            // Empty equations and comments become null, and units are only rendered when the node
            // has them.
            var dto = new ItemDto
            {
                Name = node.Name,
                UniqueId = node.UniqueID,
                Kind = BuildKinds(node, isConstant == true),
                SectionPath = group.FullyQualifiedName,
                Order = order,
                Equation = string.IsNullOrEmpty(node.EquationOBXInternal) ? null : node.EquationOBXInternal,
                Units = node.HasUnits ? node.Units.ToString() : null,
                UnitsValid = node.UnitsValid,
                IsConstant = isConstant,
                Dimensions = node.HasDimensions
                    ? node.Dimensions.Select(d => d.Name).ToList()
                    : new List<string>(),
                TimeAxis = MapTimeAxis(node.TimeAxis),
                Precedents = node.Precedents.Select(p => p.Name).ToList(),
                Dependents = node.Dependents.Select(d => d.Name).ToList(),
                Comment = string.IsNullOrEmpty(node.Comment) ? null : node.Comment,
                Problems = itemProblems,
                // The writer may fail on an item; the structural read must
                // not fail with it
                Markup = ItemMarkup(writer, node)
            };

            // A SUM OF ABOVE total sums the rows above it, so it counts as
            // the precedent of each of them - but only between its real
            // neighbours: a total still holding "A+B" from before the rows
            // meant something else does not sum
            List<string> sumOfAbove;
            // For a SUM OF ABOVE total, the engine's precedents are replaced entirely. For
            // example, total T with rows A and B above it and an old "A+C" formula gets precedents
            // [A, B].
            if (sumLinks.Precedents.TryGetValue(node, out sumOfAbove))
            {
                dto.Precedents = new List<string>();
                AppendDistinct(dto.Precedents, sumOfAbove, node.Name);
            }

            // drop the stale "A+B" reading, add the real one
            dto.Dependents = dto.Dependents
                .Where(d => !sumLinks.IsUnsummedTotal(d, node.Name))
                .ToList();
            // Continuing that example: C would have listed T as a dependent through the stale
            // formula, and the filter above drops it because T's summed set {A, B} lacks C. A
            // gains T here if the engine had not already listed it, with no duplicates and never
            // itself.
            List<string> feedsTotals;
            if (node.Name != null && sumLinks.DependentsByName.TryGetValue(node.Name, out feedsTotals))
            {
                AppendDistinct(dto.Dependents, feedsTotals, node.Name);
            }

            // A dimensioned item holding separate input values per element combination is sent as
            // those values, and its equation is cleared so only one representation travels.
            if (node.HasDimensions && node.HasMultipleInputValues())
            {
                dto.Values = BuildItemValues(node, warnings);
                dto.Equation = null;
            }

            return dto;
        }

        /// <summary>
        /// Any exception from the writer turns into null markup for that item alone, so the rest of
        /// the snapshot still builds.
        /// </summary>
        private static string ItemMarkup(Commands.CopyFormulasCommand writer, IEquationNode node)
        {
            try { return writer.ItemText(node); }
            catch (Exception) { return null; }
        }

        /// <summary>
        /// Reads the sum-of-above links from the report structure: each
        /// SUM OF ABOVE row counts the report rows above it.
        /// </summary>
        private static SumOfAboveLinks BuildSumOfAboveLinks(IProject project)
        {
            // Only nodes flagged SUM OF ABOVE with a sum-of-above report line that belongs to a
            // report contribute. If a node has several such lines, only the first one is read.
            var links = new SumOfAboveLinks();
            foreach (var node in project.EquationNodes())
            {
                if (!node.IsSumOfAbove) continue;
                var total = node.ReportLines.FirstOrDefault(r => r.IsSumOfAbove);
                if (total == null || total.ParentReport == null) continue;

                // nearest-first it returns the immediately-preceding row
                // first; the precedent list reads above-down
                var itemList = new List<string>();
                // The rows come back nearest first, so they are walked backwards to list them top
                // down. Rows with no associated node, rows naming the total itself, and repeated
                // names are all skipped.
                var rowsAbove = ModelMaker.SumOfAboveHandler.GetItemsAbove(total, false);
                for (int i = rowsAbove.Count - 1; i >= 0; i--)
                {
                    var above = rowsAbove[i];
                    var precedent = above.AssociatedSchematicNode == null
                        ? null
                        : above.AssociatedSchematicNode.Name;
                    if (precedent != null && precedent != node.Name && !itemList.Contains(precedent))
                    {
                        itemList.Add(precedent);
                    }
                }
                // Precedents is keyed by node, but SummedByTotalName is keyed by name. If two
                // totals share a name, the later one's row set replaces the earlier one's.
                links.Precedents[node] = itemList;

                if (node.Name != null)
                {
                    links.SummedByTotalName[node.Name] =
                        new HashSet<string>(itemList, StringComparer.Ordinal);
                }
                foreach (var name in itemList)
                {
                    List<string> dependents;
                    if (!links.DependentsByName.TryGetValue(name, out dependents))
                    {
                        dependents = new List<string>();
                        links.DependentsByName[name] = dependents;
                    }
                    // A row summed by several totals lists each total once, in the order the
                    // totals were visited.
                    if (!dependents.Contains(node.Name)) dependents.Add(node.Name);
                }
            }
            return links;
        }

        /// <summary>The sum-of-above links, read from the sheet's report structure.</summary>
        private sealed class SumOfAboveLinks
        {
            /// <summary>SUM OF ABOVE node -> the rows it sums (top down).</summary>
            public readonly Dictionary<IEquationNode, List<string>> Precedents =
                new Dictionary<IEquationNode, List<string>>();

            /// <summary>Row name -> the SUM OF ABOVE nodes that sum it.</summary>
            public readonly Dictionary<string, List<string>> DependentsByName =
                new Dictionary<string, List<string>>(StringComparer.Ordinal);

            /// <summary>
            /// The node name -> the rows its SUM OF ABOVE row sums. A row left
            /// out of that list is a stale "A+C" that does not add (a grand total
            /// holding an addition from before its rows meant what they now
            /// mean), so no link runs between it and that row.
            /// </summary>
            public readonly Dictionary<string, HashSet<string>> SummedByTotalName =
                new Dictionary<string, HashSet<string>>(StringComparer.Ordinal);

            /// <summary>
            /// Whether `dependentName` is a SUM OF ABOVE total whose row set
            /// excludes `itemName`. Used to drop the stale "A+B" dependent from
            /// the item it doesn't actually sum. Returns false when `dependentName`
            /// isn't a total at all (so legitimate "this formula references that total"
            /// dependents are preserved).
            /// </summary>
            public bool IsUnsummedTotal(string dependentName, string itemName)
            {
                // Example: with SummedByTotalName["Total"] = {A, B}, ("Total", "C") gives true and
                // ("Total", "A") gives false. ("X", "C") also gives false when X is not a total,
                // as does a null dependent name.
                HashSet<string> set;
                return dependentName != null
                    && SummedByTotalName.TryGetValue(dependentName, out set)
                    && !set.Contains(itemName);
            }
        }

        /// <summary>
        /// Keeps target's existing order and appends only new names, in extra's order, never adding
        /// self.
        /// </summary>
        private static void AppendDistinct(List<string> target, List<string> extra, string self)
        {
            foreach (var name in extra)
            {
                if (name != self && !target.Contains(name)) target.Add(name);
            }
        }

        /// <summary>
        /// Walks every element combination but keeps only those that hold their own input values
        /// and have at least one non-empty formatted value. Example: with 600 qualifying
        /// combinations, the first 512 are kept, then a single warning is added and the loop stops.
        /// </summary>
        private static List<ItemValueDto> BuildItemValues(IEquationNode node, List<string> warnings)
        {
            var values = new List<ItemValueDto>();
            foreach (var combo in node.Dimensions.AllCombinations())
            {
                if (node.HasMultipleInputValues(combo))
                {
                    if (values.Count >= MaxValueCombosPerItem)
                    {
                        warnings.Add("item '" + node.Name + "': element combinations exceed " + MaxValueCombosPerItem + "; values truncated");
                        break;
                    }

                    // The cast expects the engine to return an object array for any combination
                    // that reports multiple input values.
                    var raw = (object[])node.GetMultipleInputValues(combo);
                    var vals = raw.Select(FormatValue).ToList();
                    // A combination whose values are all null or empty is dropped and does not use
                    // up the cap.
                    if (vals.All(string.IsNullOrEmpty)) continue;

                    var elements = new List<string>();
                    foreach (var e in combo) elements.Add(e.Name);

                    values.Add(new ItemValueDto { Elements = elements, Values = vals });
                }
            }
            return values;
        }

        /// <summary>
        /// Doubles use the invariant culture, so 1.5 always reads "1.5" whatever the machine's
        /// locale. Null becomes an empty string, which is how BuildItemValues spots blank
        /// combinations.
        /// </summary>
        private static string FormatValue(object value)
        {
            if (value == null) return "";
            if (value is double) return ((double)value).ToString(CultureInfo.InvariantCulture);
            return value.ToString();
        }

        /// <summary>
        /// True when an item's name marks it as a flag: the name is "flag"
        /// or ends in " flag".
        /// </summary>
        private static bool IsFlagByName(string name)
        {
            // Examples: " Growth FLAG " trims to a match, "flag" matches, "Flagpole" and "Redflag"
            // do not, and null is read as an empty string, which does not match.
            string trimmed = (name ?? "").Trim();
            return trimmed.Equals("flag", StringComparison.OrdinalIgnoreCase)
                || trimmed.EndsWith(" flag", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Whether an item's headline value is a single number fixed in the model rather than recalculated by the engine each run
        /// <para/>
        /// Asks the constancy check first; inputs and placeholders fall back to the node's own flag, other items stay unknown
        /// </summary>
        private static bool? ItemIsConstant(IEquationNode node, FormulaConstancy constancy)
        {
            // A definite answer from the constancy check always wins, including false. Only when
            // it is null or missing do inputs and placeholders fall back to the node's flag, and
            // every other item stays unknown.
            bool? declared = constancy != null ? constancy.IsConstant(node) : null;
            if (declared != null) return declared;

            if (!node.IsInput && !node.IsPlaceholder) return null;

            return node.IsConstant;
        }

        /// <summary>
        /// Kinds are not exclusive; a node collects every tag that applies. "formula" marks
        /// anything that is neither an input nor a placeholder.
        /// </summary>
        private static List<string> BuildKinds(IEquationNode node, bool isConstant)
        {
            var kinds = new List<string>();
            if (node.IsInput) kinds.Add("input");
            if (!node.IsInput && !node.IsPlaceholder) kinds.Add("formula");
            if (isConstant) kinds.Add("constant");
            if (node.IsFlag || IsFlagByName(node.Name)) kinds.Add("flag");
            if (node.IsBalance) kinds.Add("balance");
            if (node.IsOpeningBalance) kinds.Add("opening_balance");
            if (node.IsCheck) kinds.Add("check");
            if (node.IsAlert) kinds.Add("alert");
            if (node.IsIndex) kinds.Add("index");
            if (node.IsHeader) kinds.Add("header");
            if (node.IsDate) kinds.Add("date");
            if (node.IsPlaceholder) kinds.Add("placeholder");
            if (node.IsRowTotal) kinds.Add("row_total");
            if (node.IsSumOfAbove) kinds.Add("sum_of_above");
            if (node.IsBuiltInTimeNode) kinds.Add("built_in_time");
            if (node.IsUnused) kinds.Add("unused");
            return kinds;
        }

        /// <summary>
        /// Values other than Primary and Secondary pass through as their lowercased enum names.
        /// </summary>
        private static string MapTimeAxis(TimeAxis axis)
        {
            switch (axis)
            {
                case TimeAxis.Primary: return "primary";
                case TimeAxis.Secondary: return "secondary";
                default: return axis.ToString().ToLowerInvariant();
            }
        }

        /// <summary>
        /// Each report becomes one ReportDto. Header lines are marked header or subheader and skip
        /// the rest of the loop. Every other line is named by its un-negated name, with the sign
        /// switch carried in Negated.
        /// </summary>
        private static List<ReportDto> BuildReports(IProject project)
        {
            var result = new List<ReportDto>();
            foreach (var report in project.Reports)
            {
                var dto = new ReportDto { Section = report.Title, Lines = new List<ReportLineDto>() };
                for (int j = 0; j < report.ReportLines.Count; j++)
                {
                    var line = report.ReportLines[j];
                    var header = line as IReportHeader;
                    if (header != null)
                    {
                        dto.Lines.Add(new ReportLineDto { Name = header.Name, Marker = header.IsReportHeader ? "header" : "subheader" });
                        continue;
                    }

                    string marker;
                    // The SUM OF ABOVE test runs before the format names, so a sum-of-above line's
                    // format never decides its marker. Lines matching neither format name exactly
                    // fall back to "link".
                    if (line.IsSumOfAbove)
                    {
                        marker = line.SumOfAboveIncludesPreviousTotal ? "total" : "subtotal";
                    }
                    else if (string.Equals(line.ReportFormatName, "ReportSubTotal", StringComparison.Ordinal))
                    {
                        marker = "subtotal";
                    }
                    else if (string.Equals(line.ReportFormatName, "ReportTotal", StringComparison.Ordinal))
                    {
                        marker = "total";
                    }
                    else
                    {
                        marker = "link";
                    }

                    dto.Lines.Add(new ReportLineDto
                    {
                        Name = line.UnNegatedName,
                        Marker = marker,
                        Negated = line.SwitchSignForReport
                    });
                }
                result.Add(dto);
            }
            return result;
        }

        /// <summary>
        /// Duration and time period stay unset when there is no primary time node. Secondary timing
        /// is filled only when the project has multiple timelines and the secondary time node
        /// exists.
        /// </summary>
        private static ModelInfoDto BuildModelInfo(IProject project)
        {
            var info = new ModelInfoDto();

            var primary = project.TimeNode(TimeAxis.Primary);
            if (primary != null)
            {
                info.Duration = primary.NumberOfPeriods;
                info.TimePeriod = primary.TimeStep.ToString();
            }

            if (project.HasMultipleTimelines)
            {
                var secondary = project.TimeNode(TimeAxis.Secondary);
                if (secondary != null)
                {
                    info.Secondary = new SecondaryTimeDto
                    {
                        Duration = secondary.NumberOfPeriods,
                        TimePeriod = secondary.TimeStep.ToString()
                    };
                }
            }

            // A missing dimension list, or a dimension with no elements list, yields no arrays or
            // an empty element list instead of failing.
            if (project.Dimensions != null)
            {
                foreach (var dim in project.Dimensions)
                {
                    var arr = new ArrayDto { Name = dim.Name };
                    if (dim.Elements != null)
                    {
                        foreach (var el in dim.Elements) arr.Elements.Add(el.Name);
                    }
                    info.Arrays.Add(arr);
                }
            }

            return info;
        }

        /// <summary>
        /// A null problem list gives an empty result and an empty index, and null entries are
        /// skipped. A problem not located on an equation node goes only into the flat list. Each
        /// indexed problem is the same DTO object in both the flat list and its node's list.
        /// </summary>
        private static List<ProblemDto> BuildProblems(List<IProblem> problems, out Dictionary<IEquationNode, List<ProblemDto>> problemsByNode)
        {
            var list = new List<ProblemDto>();
            problemsByNode = new Dictionary<IEquationNode, List<ProblemDto>>();
            if (problems == null) return list;

            foreach (var p in problems)
            {
                if (p == null) continue;
                var dto = ProblemMapper.Map(p);

                var node = p.Where as IEquationNode;
                if (node != null)
                {
                    List<ProblemDto> nodeProblems;
                    if (!problemsByNode.TryGetValue(node, out nodeProblems))
                    {
                        nodeProblems = new List<ProblemDto>();
                        problemsByNode[node] = nodeProblems;
                    }
                    nodeProblems.Add(dto);
                }

                list.Add(dto);
            }
            return list;
        }
    }
}
