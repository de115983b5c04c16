using System;
using System.Collections.Generic;
using System.Linq;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// The outcome of openbox_validate — the model's standing problems, gathered rather than
    /// raised.
    /// </summary>
    public class ValidateResult
    {
        public bool Valid { get; set; }

        public ProblemCountsDto Counts { get; set; }

        /// <summary>The standing problems found.</summary>
        public List<ProblemDto> Problems { get; set; } = new List<ProblemDto>();

        /// <summary>Advisory notices for the caller.</summary>
        public List<string> Warnings { get; set; } = new List<string>();

        /// <summary>
        /// Builds a result from a problem list, counting each severity once.
        /// "valid" is false exactly when at least one problem is an error — warnings and
        /// informational issues never fail the check.
        /// </summary>
        public static ValidateResult From(List<ProblemDto> problems, List<string> warnings)
        {
            // A null problem list counts as no problems, so the result is valid with all counts
            // zero.
            List<ProblemDto> found = problems ?? new List<ProblemDto>();
            ProblemCountsDto counts = new ProblemCountsDto
            {
                Errors = found.Count(p => string.Equals(p.Severity, "error", StringComparison.OrdinalIgnoreCase)),
                Warnings = found.Count(p => string.Equals(p.Severity, "warning", StringComparison.OrdinalIgnoreCase)),
                Info = found.Count(p => string.Equals(p.Severity, "info", StringComparison.OrdinalIgnoreCase))
            };
            // Problems holds the same list instance that was passed in, not a copy.
            return new ValidateResult
            {
                Valid = counts.Errors == 0,
                Problems = found,
                Counts = counts,
                Warnings = warnings ?? new List<string>()
            };
        }
    }

    /// <summary>Counts of problems by severity — the short summary alongside the problem list.</summary>
    public class ProblemCountsDto
    {
        public int Errors { get; set; }

        public int Warnings { get; set; }

        public int Info { get; set; }
    }
}
