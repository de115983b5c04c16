/*
 * Renders a sequence of problems as plain text: a fixed header line, then one line per non-null
 * problem. Each line is PrefixFor's severity label, the location and the message; the NoIssues
 * text is returned when there is nothing to list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using FenbeRo;

namespace ModelMaker
{
    public static class ProblemTextFormatter
    {
        public const string NoIssues = "The current model has no issues";
        public const string NoModel = "There is no current model";

        public static string Format(IEnumerable<IProblem> problems)
        {
            // The sequence is enumerated here and again in the loop, so it must yield the same
            // items both times.
            if (problems == null || !problems.Any())
            {
                return NoIssues;
            }
            var sb = new StringBuilder();
            sb.AppendLine("Here is a list of the issues with the current model. They are flagged for severity and where they occur: ");
            foreach (var problem in problems)
            {
                if (problem == null)
                {
                    continue;
                }
                sb.Append(PrefixFor(problem.Severity));
                // A warning at node Sales with message "Units are invalid" gives the line
                // "Warning: Sales: Units are invalid".
                sb.AppendLine(FriendlyWhereOf(problem) + ": " + problem.Message);
            }
            return sb.ToString();
        }

        public static string PrefixFor(Severity severity)
        {
            switch (severity)
            {
                case Severity.CriticalError:
                    return "Critical error: ";
                case Severity.Warning:
                    return "Warning: ";
                default:
                    return "Error ";
            }
        }

        private static string FriendlyWhereOf(IProblem problem)
        {
            try
            {
                return problem.FriendlyWhere;
            }
            catch (Exception)
            {
                return string.Empty;
            }
        }
    }
}
