using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>Outcome of openbox_run_checks.</summary>
    public class RunChecksResult
    {
        /// <summary>
        /// Whether every check held; alerts and extra items are reported alongside.
        /// </summary>
        public bool AllPassed { get; set; }

        /// <summary>
        /// Advisory notices that do not by themselves fail the run.
        /// </summary>
        public List<string> Warnings { get; set; } = new List<string>();

        public List<CheckValueDto> Checks { get; set; } = new List<CheckValueDto>();

        public List<AlertValueDto> Alerts { get; set; } = new List<AlertValueDto>();

        public List<NamedValueDto> Extra { get; set; } = new List<NamedValueDto>();
    }

    /// <summary>One <c>CHECK</c> item's settled value.</summary>
    public class CheckValueDto
    {
        public string Name { get; set; }

        /// <summary>
        /// Null when the value could not be read; Error then says why.
        /// </summary>
        public double? Value { get; set; }

        /// <summary>true when the check holds, false otherwise.</summary>
        public bool Pass { get; set; }

        /// <summary>
        /// Set when the value could not be read; Pass is then false.
        /// </summary>
        public string Error { get; set; }
    }

    /// <summary>One <c>ALERT</c> item's settled value.</summary>
    public class AlertValueDto
    {
        public string Name { get; set; }

        public double? Value { get; set; }

        /// <summary>true when the alert fires, false otherwise.</summary>
        public bool Triggered { get; set; }

        public string Error { get; set; }
    }

    /// <summary>Any other requested item's settled value.</summary>
    public class NamedValueDto
    {
        public string Name { get; set; }

        public double? Value { get; set; }

        public string Error { get; set; }

        /// <summary>
        /// Rendered string for a text-valued item, where Value has no number to hold.
        /// </summary>
        public string Text { get; set; }
    }
}
