/*
 * Builds the validate_model output from a list of problems. From counts the problems by severity
 * and marks the result valid only when none has error severity.
 */
using System.Collections.Generic;
using System.Linq;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// Output of <c>validate_model</c>. <c>warnings</c> are tool-added summary lines, kept separate from engine
    /// problems.
    /// </summary>
    public class ValidateResult
    {
        public bool Valid { get; set; }
        public ProblemCountsDto Counts { get; set; }
        public List<ProblemDto> Problems { get; set; } = new List<ProblemDto>();
        public List<string> Warnings { get; set; } = new List<string>();

        /// <summary>
        /// A null problems or warnings list becomes an empty one. Severity matching ignores case,
        /// so "Error" counts as an error. Severities other than error, warning and info are not
        /// counted, so the counts can add up to less than the number of problems.
        /// </summary>
        public static ValidateResult From(List<ProblemDto> problems, List<string> warnings)
        {
            var safeProblems = problems ?? new List<ProblemDto>();
            var counts = new ProblemCountsDto
            {
                Errors = safeProblems.Count(p => string.Equals(p.Severity, "error", System.StringComparison.OrdinalIgnoreCase)),
                Warnings = safeProblems.Count(p => string.Equals(p.Severity, "warning", System.StringComparison.OrdinalIgnoreCase)),
                Info = safeProblems.Count(p => string.Equals(p.Severity, "info", System.StringComparison.OrdinalIgnoreCase)),
            };
            // Example: severities error, WARNING and lint give Errors 1, Warnings 1, Info 0 and
            // Valid false.
            return new ValidateResult
            {
                Valid = counts.Errors == 0,
                Problems = safeProblems,
                Counts = counts,
                Warnings = warnings ?? new List<string>(),
            };
        }
    }

    public class ProblemCountsDto
    {
        public int Errors { get; set; }
        public int Warnings { get; set; }
        public int Info { get; set; }
    }
}
