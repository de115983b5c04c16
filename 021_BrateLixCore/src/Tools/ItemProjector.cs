using System.Collections.Generic;
using System.Linq;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Projects <see cref="ItemDto"/> records down to a requested detail level before they go on the wire.
    /// </summary>
    public static class ItemProjector
    {
        /// <summary>
        /// Returns a copy of <paramref name="item"/> trimmed to <paramref name="detail"/>.
        /// "full" keeps everything, "summary" drops equation/edges/problems/comment/values, and "names" keeps only identifying fields.
        /// Any other value throws <see cref="ToolArgumentException"/>.
        /// </summary>
        public static ItemDto Trim(ItemDto item, string detail)
        {
            // A null item stays null, so TrimAll can carry null entries through unchanged.
            if (item == null)
            {
                return null;
            }

            // Shallow-copy lists so mutating the result never affects the original DTO.
            ItemDto copy = new ItemDto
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
                Values = item.Values == null
                    ? null
                    : item.Values.Select(v => new ItemValueDto
                          {
                              Elements = v.Elements == null ? null : new List<string>(v.Elements),
                              Values = v.Values == null ? null : new List<string>(v.Values)
                          }).ToList()
            };

            // Detail strings are matched case-sensitively; "Full" or "SUMMARY" falls to the
            // default branch and throws.
            switch (detail)
            {
                case "full":
                    return copy;
                case "summary":
                    // Summary keeps units, dimensions, kind and order, which are enough to list
                    // items without their formulas or series.
                    copy.Equation = null;
                    copy.Precedents = null;
                    copy.Dependents = null;
                    copy.Problems = null;
                    copy.Comment = null;
                    copy.Values = null;
                    return copy;
                case "names":
                    // Names keeps only Name, Kind and SectionPath so an outline of a large model
                    // stays small.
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
                    copy.Values = null;
                    return copy;
                default:
                    // Validation happens after the copy is built, so an unknown detail still costs
                    // one copy before throwing.
                    throw new ToolArgumentException("Unknown detail value: " + detail);
            }
        }

        /// <summary>
        /// Returns a new list with <see cref="Trim"/> applied to each item; never returns null.
        /// </summary>
        public static List<ItemDto> TrimAll(IEnumerable<ItemDto> items, string detail)
        {
            if (items == null)
            {
                return new List<ItemDto>();
            }

            // Detail is checked per item, so an empty input list returns empty even when the
            // detail value is invalid.
            return items.Select(item => Trim(item, detail)).ToList();
        }
    }
}
