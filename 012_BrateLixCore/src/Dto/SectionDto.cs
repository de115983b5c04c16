using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// One <c>OUTLINE</c> section — its path and its flags always, its item list and the
    /// section's own item count only for a non-recursive read.
    /// </summary>
    public class SectionDto
    {
        public string Path { get; set; }

        public List<string> Flags { get; set; } = new List<string>();

        /// <summary>
        /// Null for a recursive read; set only when the section's own items are listed.
        /// </summary>
        public int? ItemCount { get; set; }

        /// <summary>
        /// Null for a recursive read, where only the path and flags are given.
        /// </summary>
        public List<ItemDto> Items { get; set; }
    }
}
