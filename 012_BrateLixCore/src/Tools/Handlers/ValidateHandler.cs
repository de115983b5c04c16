/*
 * Loads a model and returns its recorded problems together with the load warnings, optionally
 * narrowed to named check categories and to one section. The filters are lazy LINQ queries applied
 * in turn, and they run only when ToList builds the result.
 */
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    public static class ValidateHandler
    {
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            var modelPath = Args.RequiredString(args, "model_path");
            var checks = Args.OptionalStringList(args, "checks");
            var section = Args.OptionalString(args, "section", null);

            var snapshot = engine.LoadModel(modelPath);
            IEnumerable<ProblemDto> problems = snapshot.Problems ?? new List<ProblemDto>();
            var warnings = new List<string>(snapshot.Warnings ?? new List<string>());

            if (checks != null && checks.Count > 0)
            {
                // Problems with no check category always pass the checks filter. They are counted
                // first so that a warning can report how many were let through. Check names match
                // case-insensitively.
                int uncategorised = problems.Count(p => string.IsNullOrEmpty(p.Check));
                problems = problems.Where(p => string.IsNullOrEmpty(p.Check) || checks.Contains(p.Check, System.StringComparer.OrdinalIgnoreCase));
                if (uncategorised > 0)
                    warnings.Add(uncategorised + " problem(s) carry no check category and are included regardless of the checks filter.");
            }

            if (!string.IsNullOrEmpty(section))
                problems = problems.Where(p => SectionFilter.Matches(p.SectionPath, section));

            return ToolResult.Ok(ValidateResult.From(problems.ToList(), warnings));
        }
    }
}
