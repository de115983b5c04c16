/*
 * Returns a page of items from one loaded model, chosen either by an explicit list of names or by
 * a section filter. Names take precedence when both are given. Named lookups keep the caller's
 * order and stop at the first unknown name with a NameNotFound error. Section lookups are sorted
 * by section path, then by item order. The matched list is paged and then trimmed to the requested
 * detail level, and the model's warnings are copied into the result.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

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
            int limit = Args.OptionalInt(args, "limit", 200);
            int offset = Args.OptionalInt(args, "offset", 0);

            // An empty names list counts as absent, just like a missing one.
            bool hasNames = names != null && names.Count > 0;
            bool hasSection = !string.IsNullOrEmpty(section);

            // This check runs before the model is loaded, so a bad request never reaches the
            // engine.
            if (!hasNames && !hasSection)
            {
                throw new ToolArgumentException("Either 'names' or 'section' is required.");
            }

            ModelSnapshot snapshot = engine.LoadModel(modelPath);
            List<ItemDto> items = snapshot.Items ?? new List<ItemDto>();

            List<ItemDto> matched;

            if (hasNames)
            {
                matched = new List<ItemDto>();
                List<string> allNames = items.Select(i => i.Name).ToList();

                foreach (string name in names)
                {
                    // The first item with the exact name wins. A name requested twice appears
                    // twice in the result.
                    ItemDto item = items.FirstOrDefault(i => string.Equals(i.Name, name, System.StringComparison.Ordinal));
                    if (item == null)
                    {
                        string suggestion = NameSuggester.Suggest(name, allNames);
                        string hint = suggestion != null ? "Did you mean [" + suggestion + "]?" : null;
                        // A single unknown name fails the whole request, with no partial list. A
                        // hint is added only when the suggester finds a close name.
                        return ToolResult.Error(ErrorCode.NameNotFound, "Name not found: [" + name + "]", hint);
                    }
                    matched.Add(item);
                }
            }
            else
            {
                matched = items
                    .Where(i => SectionFilter.Matches(i.SectionPath, section))
                    .OrderBy(i => i.SectionPath, System.StringComparer.Ordinal)
                    .ThenBy(i => i.Order ?? int.MaxValue)
                    .ToList();
            }

            int total;
            List<ItemDto> page = Paging.Apply(matched, limit, offset, out total);
            List<ItemDto> projected = ItemProjector.TrimAll(page, detail);

            GetItemsResult result = new GetItemsResult
            {
                Warnings = new List<string>(snapshot.Warnings ?? new List<string>()),
                Items = projected,
                Total = total,
                Limit = limit,
                Offset = offset
            };

            return ToolResult.Ok(result);
        }
    }
}
