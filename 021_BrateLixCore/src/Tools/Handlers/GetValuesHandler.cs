/*
 * Reads value series for named items from a model, with an optional workbook and element filter.
 * It first checks that periods is either "all" or an N:M range. Validation happens before the
 * engine call, so a malformed range never reaches it. The engine's result is copied into a new
 * list, and a null result becomes an empty one.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    public static class GetValuesHandler
    {
        /// <summary>
        /// Anchored at both ends with no room for spaces or signs, so " 1:3" and "-1:3" fail to
        /// match.
        /// </summary>
        private static readonly Regex RangePattern = new Regex(@"^(\d+):(\d+)$");

        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            string workbookPath = Args.OptionalString(args, "workbook_path", null);
            List<string> names = Args.OptionalStringList(args, "names");
            string periods = Args.OptionalString(args, "periods", "all");
            List<string> elements = Args.OptionalStringList(args, "elements");

            if (names == null || names.Count == 0)
            {
                throw new ToolArgumentException("Missing required parameter: names");
            }

            ValidatePeriods(periods);

            IList<SeriesDto> series = engine.ReadValues(modelPath, workbookPath, names, periods, elements);

            GetValuesResult result = new GetValuesResult
            {
                Series = series == null ? new List<SeriesDto>() : new List<SeriesDto>(series)
            };
            return ToolResult.Ok(result);
        }

        private static void ValidatePeriods(string periods)
        {
            // The comparison is case-sensitive, so "ALL" falls through to the range check and is
            // rejected.
            if (string.Equals(periods, "all", System.StringComparison.Ordinal))
            {
                return;
            }

            // A null periods value is matched as "", so it gets the same error as any other
            // malformed value.
            Match m = RangePattern.Match(periods ?? string.Empty);
            if (!m.Success)
            {
                throw new ToolArgumentException("Parameter 'periods' must be 'all' or 'N:M' (integers >= 1).");
            }

            int n = int.Parse(m.Groups[1].Value);
            int mv = int.Parse(m.Groups[2].Value);
            // For example, "3:5" and "2:2" pass, while "0:2" (N below 1) and "5:3" (M before N)
            // are rejected.
            if (n < 1 || mv < 1 || mv < n)
            {
                throw new ToolArgumentException("Parameter 'periods' must be 'all' or 'N:M' (integers >= 1, N <= M).");
            }
        }
    }
}
