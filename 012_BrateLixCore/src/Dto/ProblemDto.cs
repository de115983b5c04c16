/*
 * Describes one finding about the model: severity, the check that raised it, where it sits, and an
 * optional suggestion. Every field may be null.
 */
namespace BrateLix.Core.Dto
{
    public class ProblemDto
    {
        public string Severity { get; set; }

        public string Where { get; set; }

        public string SectionPath { get; set; }

        public string ItemName { get; set; }

        public int? LineNumber { get; set; }

        public string Message { get; set; }

        public string Suggestion { get; set; }

        public string Check { get; set; }
    }
}
