/*
 * Shapes the run_checks output: warning lines, CHECK and ALERT formula values, extra named values
 * and an overall pass flag. Values are nullable doubles, so a formula with no number can still be
 * listed.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// Output of <c>run_checks</c>: formulas that are logic checks (CHECK) and formulas flagged ALERT, with their
    /// current values.
    /// </summary>
    public class RunChecksResult
    {
        /// <summary>
        /// Each list starts empty rather than null, so a result with nothing added serializes as
        /// empty arrays.
        /// </summary>
        public List<string> Warnings { get; set; } = new List<string>();
        public List<CheckValueDto> Checks { get; set; } = new List<CheckValueDto>();
        public List<AlertValueDto> Alerts { get; set; } = new List<AlertValueDto>();
        public List<NamedValueDto> Extra { get; set; } = new List<NamedValueDto>();
        public bool AllPassed { get; set; }
    }

    public class CheckValueDto
    {
        public string Name { get; set; }
        public double? Value { get; set; }
        public bool Pass { get; set; }
    }

    public class AlertValueDto
    {
        public string Name { get; set; }
        public double? Value { get; set; }
        public bool Triggered { get; set; }
    }

    public class NamedValueDto
    {
        public string Name { get; set; }
        public double? Value { get; set; }
    }
}
