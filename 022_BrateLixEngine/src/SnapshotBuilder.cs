/*
 * Turns a loaded project, its problem list and the warnings gathered so far into one ModelSnapshot
 * tree. Build first maps the problems into a flat list and a lookup keyed by equation node. It
 * then walks each top-level group depth-first: each top-level group becomes a sheet, each group at
 * any depth becomes a section, and each equation node becomes an item in one flat list shared by
 * all sheets. The warnings list is shared with the walk, and BuildItemValues may append truncation
 * warnings to it. Build copies that list only after the walk, so those warnings reach the
 * snapshot. Reports and model info (time axes and dimensions) are read from the project separately
 * from the walk.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrateLix.Core.Dto;
using ModelMaker;
using FenbeRo;

namespace BrateLix.Engine
{
    internal static class SnapshotBuilder
    {
        // Curated cap on the element combinations enumerated per item, so
        // pathological/3D-per-cell arrays cannot blow up the payload.
        private const int MaxValueCombosPerItem = 512;

        /// <summary>
        /// The snapshot gets a copy of warnings, so later additions to the caller's list don't
        /// change it. Item Order restarts in every section, so it is not a global position.
        /// </summary>
        public static ModelSnapshot Build(
            IProject project,
            List<IProblem> problems,
            List<string> warnings,
            string encoding)
        {
            // The per-node lookup must exist before the walk, because BuildItem reads each node's
            // problems from it. A null problems list gives an empty list and an empty lookup.
            Dictionary<IEquationNode, List<ProblemDto>> problemsByNode;
            List<ProblemDto> problemDtos = BuildProblems(problems, out problemsByNode);

            var sheets = new List<SheetDto>();
            var items = new List<ItemDto>();

            foreach (IGroupNode group in project.TopLevelGroups)
            {
                // For each sheet this holds the top-level group's own section first, then its
                // nested groups' sections in depth-first order.
                var sections = new List<SectionDto>();
                WalkGroup(group, sections, items, problemsByNode, warnings);
                sheets.Add(new SheetDto
                {
                    Name = group.Name,
                    Flags = BuildGroupFlags(group),
                    Sections = sections,
                });
            }

            return new ModelSnapshot
            {
                Encoding = encoding,
                Warnings = new List<string>(warnings),
                Model = BuildModelInfo(project),
                Sheets = sheets,
                Reports = BuildReports(project),
                Items = items,
                Problems = problemDtos,
            };
        }

        // Every group appears as its own section; its direct equation children
        // become Items of that section. Nested groups recurse.
        private static void WalkGroup(
            IGroupNode group,
            List<SectionDto> sections,
            List<ItemDto> items,
            Dictionary<IEquationNode, List<ProblemDto>> problemsByNode,
            List<string> warnings)
        {
            // order and itemCount rise together. Order is 1-based, so the first equation child
            // gets Order 1 and the final itemCount equals the last order.
            int order = 0;
            int itemCount = 0;
            // Only equation children become items, and a group's own items are added before the
            // items of any nested group.
            foreach (IEquationNode node in group.Children.OfType<IEquationNode>())
            {
                order++;
                itemCount++;
                items.Add(BuildItem(node, group, order, problemsByNode, warnings));
            }

            // The section is added after its items are counted but before recursion, so a parent
            // section always comes before its nested sections.
            sections.Add(new SectionDto
            {
                Path = group.FullyQualifiedName,
                Flags = BuildGroupFlags(group),
                ItemCount = itemCount,
            });

            foreach (IGroupNode child in group.Children.OfType<IGroupNode>())
            {
                WalkGroup(child, sections, items, problemsByNode, warnings);
            }
        }

        /// <summary>
        /// Each test is independent, so a group may carry several flags or none. An empty list
        /// marks an ordinary group.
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

        private static ItemDto BuildItem(
            IEquationNode node,
            IGroupNode group,
            int order,
            Dictionary<IEquationNode, List<ProblemDto>> problemsByNode,
            List<string> warnings)
        {
            List<ProblemDto> nodeProblems;
            // A node with no mapped problems gets a fresh empty list, so Problems is never null.
            if (!problemsByNode.TryGetValue(node, out nodeProblems))
            {
                nodeProblems = new List<ProblemDto>();
            }

            var item = new ItemDto
            {
                Name = node.Name,
                UniqueId = node.UniqueID,
                Kind = BuildKinds(node),
                SectionPath = group.FullyQualifiedName,
                Order = order,
                Equation = string.IsNullOrEmpty(node.EquationOBXInternal) ? null : node.EquationOBXInternal,
                Units = node.HasUnits ? node.Units.ToString() : null,
                UnitsValid = node.UnitsValid,
                IsConstant = node.IsConstant,
                Dimensions = node.HasDimensions
                    ? node.Dimensions.Select(d => d.Name).ToList()
                    : new List<string>(),
                TimeAxis = MapTimeAxis(node.TimeAxis),
                Precedents = node.Precedents.Select(p => p.Name).ToList(),
                Dependents = node.Dependents.Select(d => d.Name).ToList(),
                Comment = string.IsNullOrEmpty(node.Comment) ? null : node.Comment,
                Problems = nodeProblems,
            };

            // Dimensioned inputs with multiple values are reported as values[]
            // rather than equation.
            if (node.HasDimensions && node.HasMultipleInputValues())
            {
                // Equation is cleared after Values is filled, so such an item carries element
                // values and no equation text even if it had one.
                item.Values = BuildItemValues(node, warnings);
                item.Equation = null;
            }

            return item;
        }

        // Enumerates the element combinations of a dimensioned input item and
        // keeps those that carry values.
        private static List<ItemValueDto> BuildItemValues(IEquationNode node, List<string> warnings)
        {
            var result = new List<ItemValueDto>();
            foreach (MMElements combination in node.Dimensions.AllCombinations())
            {
                // Combinations without multiple input values are skipped before the cap check, so
                // they never count toward it.
                if (!node.HasMultipleInputValues(combination))
                {
                    continue;
                }
                // The cap counts only kept combinations. With 512 already kept, the next
                // qualifying combination adds one warning and stops the loop, so no more than 512
                // are returned.
                if (result.Count >= MaxValueCombosPerItem)
                {
                    warnings.Add("item '" + node.Name + "': element combinations exceed "
                        + MaxValueCombosPerItem + "; values truncated");
                    break;
                }

                // Each entry of the returned array becomes one column string through FormatValue,
                // so null entries become empty strings.
                List<string> columns = ((object[])node.GetMultipleInputValues(combination))
                    .Select(FormatValue)
                    .ToList();
                // A combination whose columns are all empty is dropped and doesn't count toward
                // the cap.
                if (columns.All(string.IsNullOrEmpty))
                {
                    continue;
                }

                List<string> elements = combination
                    .Select(e => e.Name)
                    .ToList();
                result.Add(new ItemValueDto
                {
                    Elements = elements,
                    Values = columns,
                });
            }

            return result;
        }

        /// <summary>
        /// Doubles use the invariant culture, so 1.5 stays "1.5" even under a locale with a comma
        /// decimal separator. Other values use their own ToString, and null becomes "".
        /// </summary>
        private static string FormatValue(object value)
        {
            if (value == null)
            {
                return "";
            }
            if (value is double)
            {
                return ((double)value).ToString(System.Globalization.CultureInfo.InvariantCulture);
            }
            return value.ToString();
        }

        // A single item can be several flags at once (an input used as a check
        // emits both "input" and "check").
        private static List<string> BuildKinds(IEquationNode node)
        {
            var kinds = new List<string>();
            if (node.IsInput) kinds.Add("input");
            // "formula" is not read from a flag: any node that is neither an input nor a
            // placeholder gets it. So a computed check emits both "formula" and "check".
            if (!node.IsInput && !node.IsPlaceholder) kinds.Add("formula");
            if (node.IsConstant) kinds.Add("constant");
            if (node.IsFlag) kinds.Add("flag");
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
        /// Primary and Secondary have fixed names. Any other value falls back to its enum name in
        /// lowercase, so the output is always lowercase.
        /// </summary>
        private static string MapTimeAxis(TimeAxis axis)
        {
            switch (axis)
            {
                case TimeAxis.Primary:
                    return "primary";
                case TimeAxis.Secondary:
                    return "secondary";
                default:
                    return axis.ToString().ToLowerInvariant();
            }
        }

        private static List<ReportDto> BuildReports(IProject project)
        {
            var reports = new List<ReportDto>();
            foreach (IReport report in project.Reports)
            {
                var dto = new ReportDto
                {
                    Section = report.Title,
                    Lines = new List<ReportLineDto>(),
                };

                // Report lines keep their original order in the DTO.
                for (int i = 0; i < report.ReportLines.Count; i++)
                {
                    IReportLine line = report.ReportLines[i];
                    // Headers are recognised by interface type, and IsReportHeader chooses between
                    // "header" and "subheader".
                    IReportHeader header = line as IReportHeader;
                    if (header != null)
                    {
                        dto.Lines.Add(new ReportLineDto
                        {
                            Name = header.Name,
                            Marker = header.IsReportHeader ? "header" : "subheader",
                        });
                        continue;
                    }

                    string marker;
                    // Format names are compared ordinally, so matching is case-sensitive. Any
                    // other name, including null, is marked "link".
                    if (string.Equals(line.ReportFormatName, "ReportSubTotal", StringComparison.Ordinal))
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
                    });
                }

                reports.Add(dto);
            }
            return reports;
        }

        /// <summary>
        /// Each part is optional. With no primary time node, Duration and TimePeriod keep their
        /// defaults. The secondary timeline is read only when the project has multiple timelines.
        /// Null dimension or element collections are skipped.
        /// </summary>
        private static ModelInfoDto BuildModelInfo(IProject project)
        {
            var info = new ModelInfoDto();

            ITimeNode primary = project.TimeNode(TimeAxis.Primary);
            if (primary != null)
            {
                info.Duration = primary.NumberOfPeriods;
                info.TimePeriod = primary.TimeStep.ToString();
            }

            if (project.HasMultipleTimelines)
            {
                ITimeNode secondary = project.TimeNode(TimeAxis.Secondary);
                if (secondary != null)
                {
                    info.Secondary = new SecondaryTimeDto
                    {
                        Duration = secondary.NumberOfPeriods,
                        TimePeriod = secondary.TimeStep.ToString(),
                    };
                }
            }

            if (project.Dimensions != null)
            {
                foreach (MMDimension dim in project.Dimensions)
                {
                    var arrayDto = new ArrayDto { Name = dim.Name };
                    if (dim.Elements != null)
                    {
                        foreach (MMElement el in dim.Elements)
                        {
                            arrayDto.Elements.Add(el.Name);
                        }
                    }
                    info.Arrays.Add(arrayDto);
                }
            }

            return info;
        }

        /// <summary>
        /// Every non-null problem goes into the flat list. Only problems whose Where is an equation
        /// node are also bucketed by that node, and both places hold the same DTO instance.
        /// </summary>
        private static List<ProblemDto> BuildProblems(
            List<IProblem> problems,
            out Dictionary<IEquationNode, List<ProblemDto>> problemsByNode)
        {
            var all = new List<ProblemDto>();
            problemsByNode = new Dictionary<IEquationNode, List<ProblemDto>>();
            if (problems == null)
            {
                return all;
            }

            foreach (IProblem problem in problems)
            {
                if (problem == null)
                {
                    continue;
                }

                ProblemDto dto = ProblemMapper.Map(problem);

                // Problems located on groups or anything else appear only in the flat list, never
                // on an item.
                IEquationNode owner = problem.Where as IEquationNode;
                if (owner != null)
                {
                    List<ProblemDto> bucket;
                    if (!problemsByNode.TryGetValue(owner, out bucket))
                    {
                        bucket = new List<ProblemDto>();
                        problemsByNode[owner] = bucket;
                    }
                    bucket.Add(dto);
                }

                all.Add(dto);
            }

            return all;
        }
    }
}
