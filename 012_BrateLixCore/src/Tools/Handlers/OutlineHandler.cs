/*
 * Builds a filtered outline of a loaded model: sheets holding sections, each section listing its
 * items trimmed to the requested detail. A section is kept when it matches the section filter and
 * lies within depth levels of it. Its items are picked by exact section path, ordered by their
 * order value and narrowed by kinds. Sheets left with no sections are dropped, but the totals
 * count the whole model whatever the filters. Reports are returned only when no section filter is
 * given.
 */
using System.Collections.Generic;
using System.Linq;
using BrateLix.Core.Dto;
using BrateLix.Core.Abstractions;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools.Handlers
{
    public static class OutlineHandler
    {
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            string section = Args.OptionalString(args, "section", null);
            // Zero or less means no depth limit; see WithinDepth.
            int depth = Args.OptionalInt(args, "depth", 0);
            string detail = Args.OptionalString(args, "detail", "names");
            List<string> kinds = Args.OptionalStringList(args, "kinds");

            ModelSnapshot snapshot = engine.LoadModel(modelPath);
            List<ItemDto> items = snapshot.Items ?? new List<ItemDto>();

            var sheets = new List<SheetDto>();
            foreach (SheetDto sourceSheet in snapshot.Sheets ?? new List<SheetDto>())
            {
                var sections = new List<SectionDto>();
                foreach (SectionDto sourceSection in sourceSheet.Sections ?? new List<SectionDto>())
                {
                    // The filter check must come before the depth check, because WithinDepth cuts
                    // the filter prefix off the path and relies on the path already matching it.
                    if (!SectionFilter.Matches(sourceSection.Path, section)) continue;
                    if (!WithinDepth(sourceSection.Path, section, depth)) continue;

                    // An item passes when any of its kinds equals any requested kind, ignoring
                    // case; with no kinds requested, every item passes. Items with a null Order
                    // come last.
                    List<ItemDto> sectionItems = items
                        .Where(i => string.Equals(i.SectionPath, sourceSection.Path, System.StringComparison.Ordinal))
                        .OrderBy(i => i.Order ?? int.MaxValue)
                        .Where(i => kinds == null || kinds.Count == 0
                                    || (i.Kind != null && i.Kind.Any(k => kinds.Contains(k, System.StringComparer.OrdinalIgnoreCase))))
                        .Select(i => ItemProjector.Trim(i, detail))
                        .ToList();

                    // A section whose items were all removed by kinds is still listed, and
                    // ItemCount is copied from the source rather than counted from the filtered
                    // items.
                    sections.Add(new SectionDto
                    {
                        Path = sourceSection.Path,
                        Flags = sourceSection.Flags == null
                            ? new List<string>()
                            : new List<string>(sourceSection.Flags),
                        ItemCount = sourceSection.ItemCount,
                        Items = sectionItems
                    });
                }
                // Only sheets with at least one surviving section appear in the outline.
                if (sections.Count == 0) continue;

                sheets.Add(new SheetDto
                {
                    Name = sourceSheet.Name,
                    Flags = sourceSheet.Flags == null
                        ? new List<string>()
                        : new List<string>(sourceSheet.Flags),
                    Sections = sections
                });
            }

            // Counts every section in the model, not only the ones the filters kept.
            int totalSections = (snapshot.Sheets ?? new List<SheetDto>()).SelectMany(s => s.Sections ?? new List<SectionDto>()).Count();
            var totals = new OutlineTotalsDto
            {
                Sections = totalSections,
                Inputs = items.Count(i => i.Kind != null && i.Kind.Contains("input", System.StringComparer.OrdinalIgnoreCase)),
                Formulas = items.Count(i => i.Kind != null && i.Kind.Contains("formula", System.StringComparer.OrdinalIgnoreCase))
            };

            return ToolResult.Ok(new OutlineResult
            {
                Warnings = LoadWarnings.Summarise(snapshot.Warnings),
                Model = snapshot.Model,
                Sheets = sheets,
                Reports = string.IsNullOrEmpty(section)
                    ? new List<ReportDto>(snapshot.Reports ?? new List<ReportDto>())
                    : new List<ReportDto>(),
                Totals = totals
            });
        }

        /// <summary>
        /// Counts the path segments below the filter, split on '.'. With filter "Costs.Staff", the
        /// path "Costs.Staff.Pay.Bonus" leaves "Pay.Bonus", which is two segments, so depth 1 drops
        /// it and depth 2 keeps it. The filter's own section counts zero. With no filter,
        /// "Costs.Staff" counts two.
        /// </summary>
        private static bool WithinDepth(string sectionPath, string filter, int depth)
        {
            if (depth <= 0) return true; // 0 = unlimited
            string relative;
            if (string.IsNullOrEmpty(filter))
                relative = sectionPath ?? string.Empty;
            else if (string.Equals(sectionPath, filter, System.StringComparison.Ordinal))
                relative = string.Empty;
            else
                relative = sectionPath.Substring(filter.Length + 1);
            int segments = string.IsNullOrEmpty(relative) ? 0 : relative.Split('.').Length;
            return segments <= depth;
        }
    }
}
