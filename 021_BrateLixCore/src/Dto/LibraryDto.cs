/*
 * Result shapes for the library store: a full entry with flattened string metadata, the echo
 * returned after adding, and a search result list.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    public class LibraryEntryDto
    {
        public string Category { get; set; }
        public string Title { get; set; }
        public string Path { get; set; }
        /// <summary>
        /// Initialised empty so callers can add to it without a null check.
        /// </summary>
        public Dictionary<string, string> Metadata { get; set; } = new Dictionary<string, string>();
    }

    public class LibraryAddResult
    {
        public string Category { get; set; }
        public string Title { get; set; }
        public string Path { get; set; }
    }

    public class LibrarySearchResult
    {
        public List<LibraryEntryDto> Results { get; set; } = new List<LibraryEntryDto>();
        public List<string> Warnings { get; set; } = new List<string>();
    }
}
