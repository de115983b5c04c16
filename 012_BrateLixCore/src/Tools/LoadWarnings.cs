using System;
using System.Collections.Generic;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Load warnings are how Openbox reports POSSIBLE errors, not only observations: it
    /// returns "<c>x</c> is not defined" while still producing a model, and when a merge
    /// cannot fit an item in (no free row or column band) it warns and keeps the name.
    /// Echoing every one of them after every edit buries what matters, and what is in the
    /// list is then discounted - so the ones reporting a real fault are marked with an
    /// <c>error: </c> prefix at its source, shown in full, and everything else collapses
    /// to a count.
    /// </summary>
    public static class LoadWarnings
    {
        /// <summary>Prefix a warning with this to mark it as an error rather than an observation.</summary>
        public const string ErrorPrefix = "error: ";

        /// <summary>Mark a warning as an error.</summary>
        public static string Error(string message)
        {
            // IsError tests this exact prefix, case-sensitively. A message that should count as an
            // error must be built here, not hand-written.
            return ErrorPrefix + message;
        }

        /// <summary>True for warnings that report an error rather than an observation.</summary>
        public static bool IsError(string warning)
        {
            return warning != null && warning.StartsWith(ErrorPrefix, StringComparison.Ordinal);
        }

        /// <summary>
        /// Everything worth reading from a batch of load warnings: every error in it, in
        /// full, and one line saying how many observations there were behind them.
        /// </summary>
        public static List<string> Summarise(IEnumerable<string> warnings, string label = null)
        {
            // Errors keep their original order. The count line, when present, is always last.
            var result = new List<string>();
            if (warnings == null)
                return result;
            int observations = 0;
            foreach (var warning in warnings)
            {
                if (IsError(warning))
                    result.Add(warning);
                else
                    observations++;
            }
            // Example: two errors and five other warnings with label "b.obx" give three lines, the
            // last "5 load warning(s) for b.obx not shown; call validate to list them". No line is
            // added when there are no observations.
            if (observations > 0)
                result.Add(observations + " load warning(s) "
                    + (label == null ? string.Empty : "for " + label + " ")
                    + "not shown; call validate to list them");
            return result;
        }
    }
}
