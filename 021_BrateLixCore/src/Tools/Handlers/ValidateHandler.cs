using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    /// <summary>
    /// Implements the validate tool: loads a model and returns its validation problems. The
    /// <c>checks</c> and <c>section</c> filters are applied to the problem rows; problems that
    /// carry no check category always pass the <c>checks</c> filter and are reported in a warning.
    /// </summary>
    public static class ValidateHandler
    {
        /// <summary>Executes the tool against the supplied engine and argument payload.</summary>
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            List<string> checks = Args.OptionalStringList(args, "checks");
            string section = Args.OptionalString(args, "section", null);

            ModelSnapshot snapshot = engine.LoadModel(modelPath);
            List<ProblemDto> source = snapshot.Problems ?? new List<ProblemDto>();
            List<string> warnings = new List<string>(snapshot.Warnings ?? new List<string>());

            IEnumerable<ProblemDto> problems = source;

            if (checks != null && checks.Count > 0)
            {
                // Counted before filtering, since after the Where clause below the uncategorized
                // rows are still present but indistinguishable from matches.
                int uncategorizedCount = problems.Count(p => string.IsNullOrEmpty(p.Check));
                problems = problems.Where(p =>
                    string.IsNullOrEmpty(p.Check)
                    || checks.Contains(p.Check, System.StringComparer.OrdinalIgnoreCase));
                if (uncategorizedCount > 0)
                {
                    warnings.Add(uncategorizedCount.ToString()
                        + " problem(s) carry no check category and are included regardless of the checks filter.");
                }
            }

            if (!string.IsNullOrEmpty(section))
            {
                // Applied after the checks filter, so uncategorized problems can still be removed
                // by section even though the warning already counted them.
                problems = problems.Where(p => SectionFilter.Matches(p.SectionPath, section));
            }

            // ToList forces the deferred LINQ chain once; the filters run here, not where they
            // were declared.
            return ToolResult.Ok(ValidateResult.From(problems.ToList(), warnings));
        }
    }
}
