using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    /// <summary>
    /// Implements the trace tool: walks a model item's dependency chain (the inputs it reads and
    /// the cells depending on it). A standard mode expands hop by hop up to the requested depth;
    /// an "ultimate" mode computes the full upstream closure regardless of depth. A
    /// never-visit-twice guard keeps the walk from looping on diamond or cyclic dependencies.
    /// </summary>
    public static class TraceHandler
    {
        /// <summary>Executes the tool against the supplied engine and argument payload.</summary>
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            string name = Args.RequiredString(args, "name");
            string direction = Args.OptionalString(args, "direction", "upstream");
            int depth = Args.OptionalInt(args, "depth", 1);
            bool ultimate = Args.OptionalBool(args, "ultimate", false);
            bool inputsOnly = Args.OptionalBool(args, "inputs_only", false);

            if (direction != "upstream"
                && direction != "downstream"
                && direction != "both")
            {
                throw new ToolArgumentException(
                    "Parameter 'direction' must be one of: upstream, downstream, both.");
            }

            // Depth below 1 is raised to 1 rather than rejected, so "depth": 0 or a negative value
            // still returns one hop.
            if (depth < 1)
            {
                depth = 1;
            }

            ModelSnapshot snapshot = engine.LoadModel(modelPath);
            List<ItemDto> items = snapshot.Items ?? new List<ItemDto>();

            // Ordinal comparer: lookups are case-sensitive, so "Revenue" and "revenue" are
            // different items.
            Dictionary<string, ItemDto> byName = new Dictionary<string, ItemDto>(StringComparer.Ordinal);
            foreach (ItemDto item in items)
            {
                // On duplicate names the first item in engine order wins; later duplicates are
                // unreachable by name. Null-named items are never indexed.
                if (item.Name != null && !byName.ContainsKey(item.Name))
                {
                    byName[item.Name] = item;
                }
            }

            ItemDto root;
            if (!byName.TryGetValue(name, out root))
            {
                // The not-found path returns a tool-level error result rather than throwing, so
                // the client sees it as a tool failure, not a protocol error.
                string suggestion = NameSuggester.Suggest(name, items.Select(i => i.Name));
                string error = suggestion != null ? "Did you mean [" + suggestion + "]?" : null;
                return ToolResult.Error(ErrorCode.NameNotFound, "Name not found: [" + name + "]", error);
            }

            // Copied so the snapshot's own warning list is never mutated by this call.
            List<string> warnings = new List<string>(snapshot.Warnings ?? new List<string>());

            // Ultimate mode ignores both depth and direction; it always walks upstream to the full
            // closure and reports it as a single level.
            if (ultimate)
            {
                List<ItemDto> allReachable = ComputeUltimateClosure(root, byName);

                List<ItemDto> filtered;
                if (inputsOnly)
                {
                    // Kind is a collection of strings here; an item qualifies when any entry
                    // equals "input" ignoring case.
                    filtered = allReachable
                        .Where(i => i.Kind != null
                            && i.Kind.Contains("input", StringComparer.OrdinalIgnoreCase))
                        .ToList();
                }
                else
                {
                    // Without inputs_only, the leaves of the closure are returned instead: items
                    // with no precedents at all. An item whose precedent names all fail to resolve
                    // is not a leaf by this rule.
                    filtered = allReachable
                        .Where(i => i.Precedents == null || i.Precedents.Count == 0)
                        .ToList();
                }

                return ToolResult.Ok(new TraceResult
                {
                    Warnings = warnings,
                    Root = ItemProjector.Trim(root, "full"),
                    Levels = new List<List<ItemDto>> { ItemProjector.TrimAll(filtered, "summary") },
                    Truncated = false
                });
            }

            // Standard depth-bounded traversal with a visited guard shared across all hops.
            List<List<ItemDto>> rawLevels = new List<List<ItemDto>>();
            // Seeding the root as visited keeps it out of every level even when a cycle leads back
            // to it.
            HashSet<string> visited = new HashSet<string>(StringComparer.Ordinal) { root.Name };
            List<ItemDto> current = new List<ItemDto> { root };
            bool truncated = false;

            for (int hop = 0; hop < depth; hop++)
            {
                List<string> frontier = new List<string>();
                foreach (ItemDto item in current)
                {
                    CollectNeighborNames(item, direction, frontier);
                }

                List<ItemDto> next = new List<ItemDto>();
                // Separate from visited so a name reached twice within the same hop is emitted
                // once, while visited still only grows after the hop completes.
                HashSet<string> dedup = new HashSet<string>(StringComparer.Ordinal);
                foreach (string candidate in frontier)
                {
                    if (candidate == null)
                    {
                        continue;
                    }

                    if (visited.Contains(candidate))
                    {
                        continue;
                    }

                    // Order of levels follows the first appearance in the frontier, i.e.
                    // engine-reported neighbour order.
                    if (!dedup.Add(candidate))
                    {
                        continue;
                    }

                    ItemDto neighbor;
                    if (byName.TryGetValue(candidate, out neighbor))
                    {
                        next.Add(neighbor);
                    }
                    // Neighbour names that match no known item are silently skipped.
                }

                // Visited is updated only after the whole hop is gathered, so every item in this
                // level sees the same visited set.
                foreach (ItemDto item in next)
                {
                    visited.Add(item.Name);
                }

                // An empty hop is not added as a level, so rawLevels never contains an empty list
                // and may hold fewer than depth entries.
                if (next.Count == 0)
                {
                    current = next;
                    break;
                }

                rawLevels.Add(next);
                current = next;
            }

            // If the loop exited because it exhausted the requested depth while a later hop still
            // had unvisited neighbours, the result set is artificially clipped.
            if (rawLevels.Count == depth && current.Count > 0)
            {
                List<string> lookahead = new List<string>();
                foreach (ItemDto item in current)
                {
                    CollectNeighborNames(item, direction, lookahead);
                }

                // One extra hop of names is inspected without being resolved. A neighbour name
                // that matches no item still counts, so truncated can be true even if another hop
                // would have found nothing.
                truncated = lookahead.Any(nm => nm != null && !visited.Contains(nm));
            }

            // Root is returned in full projection, levels in summary projection, keeping large
            // traces compact.
            List<List<ItemDto>> trimmedLevels = rawLevels
                .Select(level => ItemProjector.TrimAll(level, "summary"))
                .ToList();

            return ToolResult.Ok(new TraceResult
            {
                Warnings = warnings,
                Root = ItemProjector.Trim(root, "full"),
                Levels = trimmedLevels,
                Truncated = truncated
            });
        }

        /// <summary>
        /// Collects neighbour names from one item based on traversal direction. Neighbours are
        /// appended in whatever order the engine reported them, duplicates included.
        /// </summary>
        private static void CollectNeighborNames(ItemDto item, string direction, List<string> result)
        {
            if (direction == "upstream" || direction == "both")
            {
                if (item.Precedents != null)
                {
                    // With "both", upstream names come before downstream names in the frontier.
                    result.AddRange(item.Precedents);
                }
            }

            if (direction == "downstream" || direction == "both")
            {
                if (item.Dependents != null)
                {
                    result.AddRange(item.Dependents);
                }
            }
        }

        /// <summary>
        /// Computes the full transitive upstream closure via an explicit stack, deduplicated by
        /// name with the root seeded as already visited. Cycles are bounded by that guard; no
        /// recursion is used so long chains cannot overflow the managed stack.
        /// </summary>
        private static List<ItemDto> ComputeUltimateClosure(ItemDto root, Dictionary<string, ItemDto> byName)
        {
            HashSet<string> visited = new HashSet<string>(StringComparer.Ordinal) { root.Name };
            Stack<ItemDto> stack = new Stack<ItemDto>();
            stack.Push(root);
            List<ItemDto> ordered = new List<ItemDto>();

            while (stack.Count > 0)
            {
                ItemDto item = stack.Pop();
                // Items without precedents are leaves; they were already added to the result when
                // discovered.
                if (item.Precedents == null)
                {
                    continue;
                }

                foreach (string precedentName in item.Precedents)
                {
                    if (precedentName == null || visited.Contains(precedentName))
                    {
                        continue;
                    }

                    // Marked visited even when unresolvable, so a dangling name is looked up at
                    // most once.
                    visited.Add(precedentName);
                    ItemDto precedent;
                    if (byName.TryGetValue(precedentName, out precedent))
                    {
                        // Order is discovery order from a depth-first stack, not a topological
                        // order; e.g. root precedents [A, B] add A and B, then B's precedents are
                        // expanded before A's.
                        ordered.Add(precedent);
                        stack.Push(precedent);
                    }
                }
            }

            return ordered;
        }
    }
}
