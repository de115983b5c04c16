/*
 * Answers a dependency-trace request for one named model item by walking its precedents
 * (upstream), its dependents (downstream) or both. It returns the reached items as JSON levels or
 * as a rendered text graph. Run checks and clamps the arguments, indexes the items by name, and
 * then builds one Side per direction. Each Side is either a breadth-first walk bounded by depth
 * and max_nodes, or an unbounded depth-first ultimate walk that keeps only end points. When a
 * levelled walk is truncated, it is repeated without limits so the items left out can be counted
 * by section.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    public static class TraceHandler
    {
        public const int DefaultMaxNodes = 500;
        public const int MaxMaxNodes = 5000;

        private const string Upstream = "upstream";
        private const string Downstream = "downstream";
        private const string Both = "both";

        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            var modelPath = Args.RequiredString(args, "model_path");
            var name = Args.RequiredString(args, "name");
            var direction = Args.OptionalString(args, "direction", Upstream);
            // A depth of 0 means no level limit in the levelled walk, and negative values are
            // raised to 0 below.
            var depth = Args.OptionalInt(args, "depth", 0);
            // Ultimate mode ignores depth and max_nodes, and inputs_only is only consulted in
            // ultimate mode and only for the upstream side.
            var ultimate = Args.OptionalBool(args, "ultimate", false);
            var inputsOnly = Args.OptionalBool(args, "inputs_only", false);
            var format = Args.OptionalString(args, "format", "json");
            var excludeKindsArg = Args.OptionalStringList(args, "exclude_kinds");
            var maxNodes = Args.OptionalInt(args, "max_nodes", DefaultMaxNodes);

            if (direction != Upstream && direction != Downstream && direction != Both)
                throw new ToolArgumentException("Parameter 'direction' must be one of: upstream, downstream, both.");
            if (format != "json" && format != "text")
                throw new ToolArgumentException("Parameter 'format' must be one of: json, text.");
            // Only a purely downstream trace rejects the flag; with both, it still reaches the
            // upstream side.
            if (inputsOnly && direction == Downstream)
                throw new ToolArgumentException("Parameter 'inputs_only' applies to the upstream direction only.");
            if (depth < 0) depth = 0;
            // Clamped into 1..MaxMaxNodes, so 0 becomes 1 and 9000 becomes 5000.
            if (maxNodes < 1) maxNodes = 1;
            else if (maxNodes > MaxMaxNodes) maxNodes = MaxMaxNodes;
            // Exclusion matching is case-insensitive, and a missing list becomes an empty set,
            // which turns off every exclusion check.
            var excludeKinds = new HashSet<string>(excludeKindsArg ?? new List<string>(), StringComparer.OrdinalIgnoreCase);

            var snapshot = engine.LoadModel(modelPath);
            var items = snapshot.Items ?? new List<ItemDto>();
            var map = new Dictionary<string, ItemDto>(StringComparer.Ordinal);
            var modelOrder = new Dictionary<string, int>(StringComparer.Ordinal);
            // Null names are skipped, and for a duplicate name the first item wins. modelOrder
            // records that item's list index, which is used later to sort frontier and beyond
            // names in model order.
            for (int i = 0; i < items.Count; i++)
            {
                var item = items[i];
                if (item.Name == null || map.ContainsKey(item.Name)) continue;
                map[item.Name] = item;
                modelOrder[item.Name] = i;
            }

            ItemDto root;
            // An unknown root gives an error result instead of throwing, with a closest-name hint
            // when the suggester finds one.
            if (!map.TryGetValue(name, out root))
            {
                var suggestion = NameSuggester.Suggest(name, items.Select(i => i.Name));
                var hint = suggestion != null ? "Did you mean [" + suggestion + "]?" : null;
                return ToolResult.Error(ErrorCode.NameNotFound, "Name not found: [" + name + "]", hint);
            }

            var loadWarnings = LoadWarnings.Summarise(snapshot.Warnings, null);
            // For both, upstream is built first, so sides[0] is upstream and sides[1] is
            // downstream, which the envelope code below relies on.
            var directions = direction == Both ? new[] { Upstream, Downstream } : new[] { direction };

            var sides = new List<Side>();
            foreach (var d in directions)
            {
                sides.Add(ultimate
                    ? BuildUltimateSide(root, map, d, inputsOnly && d == Upstream, excludeKinds)
                    : BuildLevelledSide(root, map, modelOrder, d, depth, maxNodes, excludeKinds));
            }

            // Excluded is the number of distinct excluded names across all sides, and it is left
            // null instead of 0 when nothing was excluded.
            var excludedSet = new HashSet<string>(StringComparer.Ordinal);
            foreach (var side in sides) excludedSet.UnionWith(side.Walk.ExcludedNames);

            var envelope = new TraceResult
            {
                Warnings = loadWarnings,
                Root = ItemProjector.Trim(root, "full"),
                Truncated = sides.Any(s => s.Walk.Truncated),
                Excluded = excludedSet.Count > 0 ? excludedSet.Count : (int?)null,
            };

            bool isText = format == "text";
            // With both directions, levels, frontier and beyond move onto the per-side DTOs. A
            // single direction puts them on the envelope itself, and frontier and beyond stay null
            // unless the walk was truncated.
            if (direction == Both)
            {
                envelope.Levels = null;
                envelope.Upstream = ToSideDto(sides[0], map, excludeKinds, isText);
                envelope.Downstream = ToSideDto(sides[1], map, excludeKinds, isText);
            }
            else
            {
                var side = sides[0];
                envelope.Levels = isText ? null : ProjectLevels(side, map, excludeKinds);
                envelope.Frontier = side.Walk.Truncated ? side.Walk.Frontier : null;
                envelope.Beyond = side.Walk.Truncated ? side.Beyond : null;
            }

            // Text output replaces the JSON levels, which are left null above, with one graph
            // rendered from every side.
            if (isText)
            {
                envelope.Format = "text";
                envelope.Graph = TraceTextRenderer.Render(
                    root, sides.Select(s => ToTextSide(root, s, map, depth, maxNodes, excludeKinds)).ToList());
            }

            return ToolResult.Ok(envelope);
        }

        // ------------------------------------------------------------------
        // Levelled walk: while any would-be returned item has level >= depth
        // AND has an unvisited neighbour, set truncated: true.
        // ------------------------------------------------------------------

        private static Side BuildLevelledSide(ItemDto root, Dictionary<string, ItemDto> map,
            Dictionary<string, int> modelOrder, string direction, int depth, int maxNodes,
            HashSet<string> excludeKinds)
        {
            // The first walk is the one returned. Only when it was cut short is a second,
            // unlimited walk run, so the summary can report how many items lay beyond the limit.
            var walk = RunWalk(root, map, modelOrder, direction, depth, maxNodes, excludeKinds);
            var side = new Side { Direction = direction, Walk = walk };
            if (walk.Truncated)
            {
                var unlimited = RunWalk(root, map, modelOrder, direction, 0, int.MaxValue, excludeKinds);
                side.Beyond = SummariseBeyond(unlimited, walk, map, modelOrder);
            }
            return side;
        }

        private static Walk RunWalk(ItemDto root, Dictionary<string, ItemDto> map,
            Dictionary<string, int> modelOrder, string direction, int depth, int maxNodes,
            HashSet<string> excludeKinds)
        {
            // The root is marked visited so that cycles back to it are ignored, but it is neither
            // counted in ItemCount nor placed in Levels.
            var walk = new Walk();
            walk.Visited.Add(root.Name);
            var current = new List<ItemDto> { root };

            // Each pass builds one level from the neighbours of the previous level. With depth 0
            // the loop runs until a level comes out empty or max_nodes is reached.
            for (int lvl = 0; depth == 0 || lvl < depth; lvl++)
            {
                var candidates = new List<string>();
                foreach (var item in current) CollectNeighborNames(item, direction, candidates);

                var newLevel = new List<ItemDto>();
                // Visited is only updated after the whole level is built, so levelSeen stops a
                // name shared by two items of this level from being added twice.
                var levelSeen = new HashSet<string>(StringComparer.Ordinal);
                foreach (var candidate in candidates)
                {
                    if (candidate == null || walk.Visited.Contains(candidate) || !levelSeen.Add(candidate)) continue;
                    ItemDto item;
                    if (!map.TryGetValue(candidate, out item)) continue;
                    // Excluded items are recorded but are neither returned nor walked through, so
                    // anything reachable only through them is not reached.
                    if (IsExcluded(item, excludeKinds)) { walk.ExcludedNames.Add(candidate); continue; }
                    // ItemCount accumulates across levels. Example: with max_nodes 3 and root
                    // precedents A, B, C, D, level 1 gets A to C, and reaching D sets truncation;
                    // the break drops any candidates after it.
                    if (walk.ItemCount >= maxNodes)
                    {
                        walk.Truncated = true;
                        walk.TruncationReason = "max_nodes";
                        break;
                    }
                    newLevel.Add(item);
                    walk.ItemCount++;
                }

                foreach (var item in newLevel) walk.Visited.Add(item.Name);
                // An empty level ends the walk without being stored. This also happens when the
                // limit was already reached at the first candidate of a level, and in that case
                // Truncated stays set.
                if (newLevel.Count == 0) break;
                walk.Levels.Add(newLevel);
                current = newLevel;
                if (walk.Truncated) break;
            }

            // Having exactly depth levels does not by itself mean truncation. The next level's
            // neighbours are checked, and only an unvisited, known, non-excluded one marks the
            // walk as cut by depth.
            if (!walk.Truncated && depth > 0 && walk.Levels.Count == depth)
            {
                var nextCandidates = new List<string>();
                foreach (var item in current) CollectNeighborNames(item, direction, nextCandidates);
                if (nextCandidates.Any(nm => IsUnvisitedNeighbour(nm, walk, map, excludeKinds)))
                {
                    walk.Truncated = true;
                    walk.TruncationReason = "depth";
                }
            }

            // Frontier lists the returned items that still have an unreached neighbour, in model
            // order. The root is never included because it is not in Levels.
            if (walk.Truncated)
            {
                walk.Frontier = walk.Levels
                    .SelectMany(level => level)
                    .Where(item =>
                    {
                        var cands = new List<string>();
                        CollectNeighborNames(item, direction, cands);
                        return cands.Any(nm => IsUnvisitedNeighbour(nm, walk, map, excludeKinds));
                    })
                    .OrderBy(item => OrderOf(item.Name, modelOrder))
                    .Select(item => item.Name)
                    .ToList();
            }

            return walk;
        }

        /// <summary>
        /// A null, already visited, unknown or excluded name does not count as an unvisited
        /// neighbour.
        /// </summary>
        private static bool IsUnvisitedNeighbour(string nm, Walk walk, Dictionary<string, ItemDto> map, HashSet<string> excludeKinds)
        {
            if (nm == null || walk.Visited.Contains(nm)) return false;
            ItemDto n;
            return map.TryGetValue(nm, out n) && !IsExcluded(n, excludeKinds);
        }

        // ------------------------------------------------------------------
        // Ultimate mode: DFS collecting only terminal nodes in one direction.
        // ------------------------------------------------------------------

        private static Side BuildUltimateSide(ItemDto root, Dictionary<string, ItemDto> map,
            string direction, bool inputsOnly, HashSet<string> excludeKinds)
        {
            // Visited is marked when an item is pushed, so each reachable item is discovered and
            // pushed once, even in a cyclic graph.
            var walk = new Walk();
            walk.Visited.Add(root.Name);
            var discovered = new List<ItemDto>();
            var stack = new Stack<ItemDto>();
            stack.Push(root);

            while (stack.Count > 0)
            {
                var item = stack.Pop();
                var neighbours = new List<string>();
                CollectNeighborNames(item, direction, neighbours);
                foreach (var nm in neighbours)
                {
                    ItemDto n;
                    if (nm == null || walk.Visited.Contains(nm) || !map.TryGetValue(nm, out n)) continue;
                    if (IsExcluded(n, excludeKinds)) { walk.ExcludedNames.Add(nm); continue; }
                    walk.Visited.Add(nm);
                    discovered.Add(n);
                    stack.Push(n);
                }
            }

            // Terminals come only from discovered items, so the root is never one. The test reads
            // the raw Precedents or Dependents lists, so an item whose neighbours are all excluded
            // or missing from the map does not count as terminal.
            List<ItemDto> terminals;
            string label;
            if (direction == Downstream)
            {
                terminals = discovered.Where(i => i.Dependents == null || i.Dependents.Count == 0).ToList();
                label = "terminal sinks";
            }
            else if (inputsOnly)
            {
                // Here Kind must contain an element equal to input, ignoring case, whereas HasKind
                // matches a substring.
                terminals = discovered.Where(i => i.Kind != null && i.Kind.Contains("input", StringComparer.OrdinalIgnoreCase)).ToList();
                label = "inputs";
            }
            else
            {
                terminals = discovered.Where(i => i.Precedents == null || i.Precedents.Count == 0).ToList();
                label = "terminal sources";
            }

            // The result is a single level that is never truncated, so frontier and beyond stay
            // null for ultimate sides.
            walk.Levels.Add(terminals);
            walk.ItemCount = terminals.Count;
            return new Side { Direction = direction, Ultimate = true, UltimateLabel = label, Walk = walk };
        }

        /// <summary>
        /// Counts the names reached by the unlimited walk but not returned, grouped by SectionPath,
        /// with items that lack a path under an empty key. Example: unreturned X and Y in section S
        /// plus Z with no path give Total 3 and BySection S: 2, empty: 1. The root is in both
        /// visited sets, so it is never counted.
        /// </summary>
        private static TraceBeyondDto SummariseBeyond(Walk full, Walk returned, Dictionary<string, ItemDto> map, Dictionary<string, int> modelOrder)
        {
            var beyondNames = full.Visited.Where(nm => !returned.Visited.Contains(nm))
                .OrderBy(nm => OrderOf(nm, modelOrder)).ToList();
            var bySection = new Dictionary<string, int>(StringComparer.Ordinal);
            foreach (var nm in beyondNames)
            {
                ItemDto it;
                var section = map.TryGetValue(nm, out it) && it.SectionPath != null ? it.SectionPath : string.Empty;
                int cur;
                bySection.TryGetValue(section, out cur);
                bySection[section] = cur + 1;
            }
            return new TraceBeyondDto { Total = beyondNames.Count, BySection = bySection };
        }

        private static TraceSideDto ToSideDto(Side side, Dictionary<string, ItemDto> map,
            HashSet<string> excludeKinds, bool isText)
        {
            return new TraceSideDto
            {
                Levels = isText ? null : ProjectLevels(side, map, excludeKinds),
                Truncated = side.Walk.Truncated,
                Frontier = side.Walk.Truncated ? side.Walk.Frontier : null,
                Beyond = side.Walk.Truncated ? side.Beyond : null,
            };
        }

        /// <summary>
        /// Each returned item is trimmed to its summary form. Only the neighbour list for the walk
        /// direction is replaced, with excluded neighbours removed, and the other list is left as
        /// the trim produced it.
        /// </summary>
        private static List<List<ItemDto>> ProjectLevels(Side side, Dictionary<string, ItemDto> map, HashSet<string> excludeKinds)
        {
            var levels = new List<List<ItemDto>>();
            foreach (var level in side.Walk.Levels)
            {
                var projected = new List<ItemDto>();
                foreach (var item in level)
                {
                    var projectedItem = ItemProjector.Trim(item, "summary");
                    if (side.Direction == Downstream)
                        projectedItem.Dependents = FilteredNeighbours(item.Dependents, map, excludeKinds);
                    else
                        projectedItem.Precedents = FilteredNeighbours(item.Precedents, map, excludeKinds);
                    projected.Add(projectedItem);
                }
                levels.Add(projected);
            }
            return levels;
        }

        private static TraceTextSide ToTextSide(ItemDto root, Side side, Dictionary<string, ItemDto> map,
            int depth, int maxNodes, HashSet<string> excludeKinds)
        {
            var textSide = new TraceTextSide
            {
                Direction = side.Direction,
                Ultimate = side.Ultimate,
                UltimateLabel = side.UltimateLabel,
                ItemCount = side.Walk.ItemCount,
                Truncated = side.Walk.Truncated,
                TruncationReason = side.Walk.TruncationReason,
                Depth = depth,
                MaxNodes = maxNodes,
                Frontier = side.Walk.Frontier,
                Beyond = side.Beyond,
                Excluded = side.Walk.ExcludedNames.Count,
            };

            // Only a cut by node limit lists the root's direct neighbours that are known to the
            // map but were not returned, without duplicates, so the text can show what the first
            // level missed.
            if (side.Walk.Truncated && side.Walk.TruncationReason == "max_nodes")
            {
                var direct = FilteredNeighbours(side.Direction == Downstream ? root.Dependents : root.Precedents,
                    map, excludeKinds);
                textSide.UnreturnedDirect = direct
                    .Where(nm => map.ContainsKey(nm) && !side.Walk.Visited.Contains(nm))
                    .Distinct(StringComparer.Ordinal)
                    .ToList();
            }

            foreach (var level in side.Walk.Levels)
            {
                textSide.Levels.Add(level.Select(item => new TraceTextLine
                {
                    Name = item.Name,
                    Neighbours = FilteredNeighbours(side.Direction == Downstream ? item.Dependents : item.Precedents, map, excludeKinds),
                    IsInput = item.Kind != null && item.Kind.Contains("input", StringComparer.OrdinalIgnoreCase),
                    IsPlaceholder = HasKind(item, "placeholder") && !HasKind(item, "input"),
                }).ToList());
            }
            return textSide;
        }

        /// <summary>
        /// Always returns a new list, so callers can assign it to projected items. Without
        /// exclusions the names are copied as they are, nulls included. With exclusions, nulls are
        /// dropped, and names missing from the map are kept because their kind is unknown.
        /// </summary>
        private static List<string> FilteredNeighbours(List<string> names, Dictionary<string, ItemDto> map, HashSet<string> excludeKinds)
        {
            if (names == null) return new List<string>();
            if (excludeKinds.Count == 0) return new List<string>(names);
            return names.Where(n =>
            {
                ItemDto item;
                return n != null && (!map.TryGetValue(n, out item) || !IsExcluded(item, excludeKinds));
            }).ToList();
        }

        /// <summary>
        /// Any direction other than downstream reads Precedents. Names are appended with duplicates
        /// and nulls included, and the callers do the filtering.
        /// </summary>
        private static void CollectNeighborNames(ItemDto item, string direction, List<string> result)
        {
            if (direction == Downstream)
            {
                if (item.Dependents != null) result.AddRange(item.Dependents);
            }
            else if (item.Precedents != null)
            {
                result.AddRange(item.Precedents);
            }
        }

        private static bool HasKind(ItemDto item, string fragment)
        {
            return item.Kind != null && item.Kind.Any(k => k != null && k.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0);
        }

        /// <summary>
        /// An item is excluded when any Kind element equals a listed kind, compared
        /// case-insensitively by the set. An empty set excludes nothing.
        /// </summary>
        private static bool IsExcluded(ItemDto item, HashSet<string> excludeKinds)
        {
            return excludeKinds.Count > 0 && item.Kind != null && item.Kind.Any(excludeKinds.Contains);
        }

        /// <summary>
        /// Names absent from the model order sort last through int.MaxValue.
        /// </summary>
        private static int OrderOf(string name, Dictionary<string, int> modelOrder)
        {
            int rank;
            return name != null && modelOrder.TryGetValue(name, out rank) ? rank : int.MaxValue;
        }

        /// <summary>
        /// Holds the mutable state of one walk. In a levelled walk, Visited holds the root plus
        /// every returned item, while ItemCount counts only the returned items. In ultimate mode,
        /// Visited holds every discovered item and ItemCount counts only the terminals.
        /// </summary>
        private sealed class Walk
        {
            public bool Truncated;
            public string TruncationReason;
            public List<string> Frontier;
            public int ItemCount;
            public List<List<ItemDto>> Levels = new List<List<ItemDto>>();
            public HashSet<string> Visited = new HashSet<string>(StringComparer.Ordinal);
            public HashSet<string> ExcludedNames = new HashSet<string>(StringComparer.Ordinal);
        }

        /// <summary>
        /// Holds the result for one direction; Beyond is only filled for truncated levelled walks.
        /// </summary>
        private sealed class Side
        {
            public string Direction;
            public bool Ultimate;
            public string UltimateLabel;
            public Walk Walk;
            public TraceBeyondDto Beyond;
        }
    }
}
