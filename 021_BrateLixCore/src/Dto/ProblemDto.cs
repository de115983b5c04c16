using Newtonsoft.Json;

namespace BrateLix.Core.Dto
{
    // Serialized through OpenboxJson, so the keys appear in snake_case
    // (e.g. "section_path", "item_name").
    public class ProblemDto
    {
        public string Severity { get; set; }
        public string Where { get; set; }
        public string SectionPath { get; set; }
        public string ItemName { get; set; }
        /// <summary>
        /// Serialized as line_number and omitted when null, as in every mock problem.
        /// </summary>
        public int? LineNumber { get; set; }
        public string Message { get; set; }
        public string Suggestion { get; set; }
        public string Check { get; set; }
    }
}
