/*
 * Plain data holders for one model item: its identity, placement, equation, units, dependency
 * lists, attached problems and per-element values; nothing here computes or validates.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BrateLix.Core.Dto
{
    public class ItemDto
    {
        public string Name { get; set; }
        public string UniqueId { get; set; }
        public List<string> Kind { get; set; }
        public string SectionPath { get; set; }
        /// <summary>
        /// Nullable so the number can stay unset until something assigns it.
        /// </summary>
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
        /// May be null; each ItemValueDto pairs a list of element names with a list of value
        /// strings.
        /// </summary>
        public List<ItemValueDto> Values { get; set; }
    }

    public class ItemValueDto
    {
        public List<string> Elements { get; set; }
        public List<string> Values { get; set; }
    }
}
