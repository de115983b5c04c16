/*
 * Checks a value request's arguments and passes the names, periods, optional elements and workbook
 * path to the engine's value reader, wrapping whatever series come back. Only names and the shape
 * of periods are checked here; everything else is left to the engine.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
using BrateLix.Core.Dto;
using BrateLix.Core.Abstractions;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools.Handlers
{
    public static class GetValuesHandler
    {
        /// <summary>
        /// Two runs of digits separated by a colon, with nothing before or after, such as "3:12".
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
                throw new ToolArgumentException("Missing required parameter: names");

            ValidatePeriods(periods);

            System.Collections.Generic.IList<SeriesDto> series =
                engine.ReadValues(modelPath, workbookPath, names, periods, elements);

            // A null series list becomes an empty one; a non-null list is copied into a new List.
            return ToolResult.Ok(new GetValuesResult
            {
                Series = series == null
                    ? new List<SeriesDto>()
                    : new List<SeriesDto>(series)
            });
        }

        private static void ValidatePeriods(string periods)
        {
            // "all" is matched case-sensitively; "All" falls through to the range check and fails.
            if (periods == "all") return;
            Match m = RangePattern.Match(periods ?? string.Empty);
            if (!m.Success)
                throw new ToolArgumentException("Parameter 'periods' must be 'all' or 'N:M' (integers >= 1).");
            int from = int.Parse(m.Groups[1].Value);
            int to = int.Parse(m.Groups[2].Value);
            // "2:5" and "4:4" pass; "0:3" fails on the lower bound and "5:2" fails because the
            // range runs backwards.
            if (from < 1 || to < 1 || to < from)
                throw new ToolArgumentException("Parameter 'periods' must be 'all' or 'N:M' (integers >= 1, N <= M).");
        }
    }
}
