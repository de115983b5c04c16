/*
 * Describes one model item and its per-element values as plain properties. Order, UnitsValid and
 * IsConstant are nullable, so an unset value stays null and, under OpenboxJson's settings, is
 * dropped from the JSON instead of appearing as a default. Unlike the other DTOs, the lists here
 * start null.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    public class ItemDto
    {
        public string Name { get; set; }

        public string UniqueId { get; set; }

        public List<string> Kind { get; set; }

        public string SectionPath { get; set; }

        public int? Order { get; set; }

        public string Equation { get; set; }

        public string Units { get; set; }

        public bool? UnitsValid { get; set; }

        public bool? IsConstant { get; set; }

        public List<string> Dimensions { get; set; }

        public string TimeAxis { get; set; }

        public List<string> Precedents { get; set; }

        public List<string> Dependents { get; set; }

        public string Comment { get; set; }

        public List<ProblemDto> Problems { get; set; }

        /// <summary>
        /// The row's markup (e.g. "&lt;dr&gt;", "&lt;br&gt;", "&lt;st&gt;").
        /// </summary>
        public string Markup { get; set; }

        public List<ItemValueDto> Values { get; set; }
    }

    /// <summary>
    /// A single dimension-element value set for an item, e.g. Elements = [HoldCo], Values = [1200, 1180].
    /// </summary>
    public class ItemValueDto
    {
        /// <summary>
        /// One element name per dimension of the item, e.g. [HoldCo] for an item with the single
        /// dimension Company.
        /// </summary>
        public List<string> Elements { get; set; }

        /// <summary>
        /// Values are kept as strings, not numbers, so they pass through unchanged.
        /// </summary>
        public List<string> Values { get; set; }
    }
}
