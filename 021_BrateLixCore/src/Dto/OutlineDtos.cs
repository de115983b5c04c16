using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>Totals across a model's outline.</summary>
    public class OutlineTotalsDto
    {
        public int Sections { get; set; }
        public int Inputs { get; set; }
        public int Formulas { get; set; }
    }

    /// <summary>Output of <c>list_sections</c>: one section of the outline.</summary>
    public class SectionDto
    {
        public string Path { get; set; }
        /// <summary>
        /// Nullable, so a section with no count is told apart from one with zero items.
        /// </summary>
        public int? ItemCount { get; set; }
        public List<string> Flags { get; set; } = new List<string>();
        /// <summary>
        /// No default list, so this can be null.
        /// </summary>
        public List<ItemDto> Items { get; set; }
    }
}
