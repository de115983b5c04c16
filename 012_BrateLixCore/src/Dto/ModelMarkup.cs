using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// Result of rendering a snapshot back to markup text.
    /// </summary>
    public class ModelMarkup
    {
        public string Text { get; set; }

        /// <summary>
        /// Null lists are left out on write, but these defaults mean a fresh object serialises them
        /// as [].
        /// </summary>
        public List<string> Warnings { get; set; } = new List<string>();
    }
}
