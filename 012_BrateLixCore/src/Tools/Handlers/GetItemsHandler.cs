/*
 * Resolves items of a loaded model either by exact names or by section, then pages them and trims
 * them for the result. Names take precedence, so when both are given the section is ignored. A
 * name lookup keeps the caller's order and stops at the first unknown name with a suggestion drawn
 * from all item names. A section lookup returns every matching item, sorted by section path and
 * then by order. Load warnings are summarised into the result alongside the page and its paging
 * values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BrateLix.Core.Dto;
using BrateLix.Core.Abstractions;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools.Handlers
{
    public static class GetItemsHandler
    {
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            List<string> names = Args.OptionalStringList(args, "names");
            string section = Args.OptionalString(args, "section", null);
            string detail = Args.OptionalString(args, "detail", "full");
            int limit = Args.OptionalInt(args, "limit", Paging.DefaultLimit);
            int offset = Args.OptionalInt(args, "offset", 0);

            bool hasNames = names != null && names.Count > 0;
            bool hasSection = !string.IsNullOrEmpty(section);
            if (!hasNames && !hasSection)
                throw new ToolArgumentException("Either 'names' or 'section' is required.");

            ModelSnapshot snapshot = engine.LoadModel(modelPath);
            List<ItemDto> all = snapshot.Items ?? new List<ItemDto>();

            List<ItemDto> matched;
            if (hasNames)
            {
                matched = new List<ItemDto>();
                // Built once, so each failed lookup suggests from the same full list of item
                // names.
                List<string> corpus = all.Select(i => i.Name).ToList();
                foreach (string name in names)
                {
                    // Matching is exact and case-sensitive; a name listed twice puts the item on
                    // the page twice.
                    ItemDto found = all.FirstOrDefault(i => string.Equals(i.Name, name, StringComparison.Ordinal));
                    if (found == null)
                    {
                        string suggestion = NameSuggester.Suggest(name, corpus);
                        string hint = suggestion != null ? "Did you mean [" + suggestion + "]?" : null;
                        return ToolResult.Error(ErrorCode.NameNotFound,
                            "Name not found: [" + name + "]", hint);
                    }
                    matched.Add(found);
                }
            }
            else
            {
                // Within a section, items without an Order sort after ordered ones because null
                // maps to int.MaxValue.
                matched = all
                    .Where(i => SectionFilter.Matches(i.SectionPath, section))
                    .OrderBy(i => i.SectionPath, StringComparer.Ordinal)
                    .ThenBy(i => i.Order ?? int.MaxValue)
                    .ToList();
            }

            int total;
            // Paging runs on the full matched list, and trimming touches only the returned page,
            // so detail never changes which items are counted.
            List<ItemDto> page = Paging.Apply(matched, limit, offset, out total);
            List<ItemDto> projected = ItemProjector.TrimAll(page, detail);

            return ToolResult.Ok(new GetItemsResult
            {
                Warnings = LoadWarnings.Summarise(snapshot.Warnings),
                Items = projected,
                Total = total,
                Limit = limit,
                Offset = offset
            });
        }
    }
}
