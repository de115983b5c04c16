/*
 * Makes detached, reduced copies of item records for handing to a caller. It rebuilds every list
 * field of an item, then clears fields according to the requested detail level, and maps a whole
 * sequence the same way. There are only three levels, and the same switch both trims the copy and
 * rejects any other level name.
 */
using System.Collections.Generic;
using System.Linq;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools
{
    /// <summary>Projects a full <see cref="ItemDto"/> down to a smaller detail level for feed items to an LLM.</summary>
    public static class ItemProjector
    {
        /// <summary>
        /// Create a fresh copy of <paramref name="item"/> containing only the fields appropriate to
        /// <paramref name="detail"/>; never mutate the input. Throws <see cref="ToolArgumentException"/>
        /// for an unknown detail level.
        /// </summary>
        public static ItemDto Trim(ItemDto item, string detail)
        {
            // A null item yields null before the detail level is looked at, so an invalid level
            // goes unreported for it.
            if (item == null)
                return null;

            // Lists are rebuilt so that changing the copy's lists leaves the input untouched;
            // strings and the ProblemDto entries themselves are shared, not copied.
            var copy = new ItemDto
            {
                Name = item.Name,
                UniqueId = item.UniqueId,
                Kind = item.Kind == null ? null : new List<string>(item.Kind),
                SectionPath = item.SectionPath,
                Order = item.Order,
                Equation = item.Equation,
                Units = item.Units,
                UnitsValid = item.UnitsValid,
                IsConstant = item.IsConstant,
                Dimensions = item.Dimensions == null ? null : new List<string>(item.Dimensions),
                TimeAxis = item.TimeAxis,
                Precedents = item.Precedents == null ? null : new List<string>(item.Precedents),
                Dependents = item.Dependents == null ? null : new List<string>(item.Dependents),
                Comment = item.Comment,
                Problems = item.Problems == null ? null : new List<ProblemDto>(item.Problems),
                Markup = item.Markup,
                Values = item.Values == null ? null : item.Values.Select(v => new ItemValueDto
                {
                    Elements = v.Elements == null ? null : new List<string>(v.Elements),
                    Values = v.Values == null ? null : new List<string>(v.Values),
                }).ToList()
            };

            // Matching is exact and case-sensitive, so "Full" or a null detail reaches the default
            // case and throws.
            switch (detail)
            {
                case "full":
                    return copy;
                // Summary keeps identity, placement and shape: name, id, kind, section, order,
                // units and their validity, the constant flag, dimensions and time axis.
                case "summary":
                    copy.Equation = null;
                    copy.Precedents = null;
                    copy.Dependents = null;
                    copy.Problems = null;
                    copy.Comment = null;
                    copy.Markup = null;
                    copy.Values = null;
                    return copy;
                // Names keeps only Name, Kind and SectionPath.
                case "names":
                    copy.UniqueId = null;
                    copy.Order = null;
                    copy.Equation = null;
                    copy.Units = null;
                    copy.UnitsValid = null;
                    copy.IsConstant = null;
                    copy.Dimensions = null;
                    copy.TimeAxis = null;
                    copy.Precedents = null;
                    copy.Dependents = null;
                    copy.Comment = null;
                    copy.Problems = null;
                    copy.Markup = null;
                    copy.Values = null;
                    return copy;
                default:
                    throw new ToolArgumentException("Unknown detail value: " + detail);
            }
        }

        /// <summary>Project every item in <paramref name="items"/> with <see cref="Trim"/>; returns an empty list for null input.</summary>
        public static List<ItemDto> TrimAll(IEnumerable<ItemDto> items, string detail)
        {
            if (items == null)
                return new List<ItemDto>();
            // The level is checked item by item, so an empty sequence never throws even for an
            // unknown level, and null items stay as null entries.
            return items.Select(item => Trim(item, detail)).ToList();
        }
    }
}
