/*
 * Fakes the model engine in memory so the tool and protocol layers can run without the real
 * application. Each public method takes the file name from the given path and lets
 * case-insensitive substrings in it choose a failure or the model revision, checked in a fixed
 * order. LoadModel is the shared gate: EditModel, Compile and ReadValues call it first, so their
 * own checks run only for names that would load. ReadValues builds a fixed grid of 80 quarterly
 * labels, turns a period range into indices and computes synthetic numbers from each item's order,
 * period index and element position.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Mock
{
    /// <summary>
    /// An in-memory engine for exercising the MCP surface without the Openbox application.
    /// Behaviour is keyed off the file name: a name containing "missing" simulates a missing file,
    /// "invalid" an unparseable model, "noexcel" an unavailable engine, and "v2" (or a name starting
    /// with "b.") the second revision of the model.
    /// </summary>
    public sealed class MockEngine : IOpenboxEngine
    {
        /// <summary>
        /// Number of quarterly periods; labels run Q1 to Q80 and every period range is clamped to
        /// this count.
        /// </summary>
        private const Int32 PeriodCount = 80;
        /// <summary>
        /// Returned for every period when the name asked for is exactly "Blended equity IRR",
        /// whether or not the model has such an item.
        /// </summary>
        private const Double BlendedEquityIrr = 0.1042;

        /// <summary>The mock's OBX markup.</summary>
        public const String MarkupText = "<s>Solar PV</s><f>[Capacity] = 100 {MW}</f>";

        public ModelSnapshot LoadModel(String modelPath)
        {
            // A null path gives an empty name here, which matches no token, so it loads the first
            // revision.
            String fileName = GetFileName(modelPath);
            // Checked before "invalid", so a name holding both tokens reports a missing file.
            if (Contains(fileName, "missing"))
            {
                throw new OpenboxEngineException(ErrorCode.FileNotFound, "Model file not found: " + modelPath);
            }
            if (Contains(fileName, "invalid"))
            {
                throw new OpenboxEngineException(ErrorCode.ParseFailed, "mock: unparseable model");
            }
            // For example "plant_v2.obx" or "b.obx" gives the second revision; any other loadable
            // name gives the first.
            ModelSnapshot snapshot = (Contains(fileName, "v2") || StartsWith(fileName, "b."))
                ? MockModels.SolarPvV2()
                : MockModels.SolarPv();
            snapshot.ModelPath = modelPath;
            return snapshot;
        }

        public ModelMarkup ReadMarkup(String modelPath)
        {
            // Repeats LoadModel's missing and invalid checks, then returns the same fixed markup
            // whichever revision the name would select.
            String fileName = GetFileName(modelPath);
            if (Contains(fileName, "missing"))
            {
                throw new OpenboxEngineException(ErrorCode.FileNotFound, "Model file not found: " + modelPath);
            }
            if (Contains(fileName, "invalid"))
            {
                throw new OpenboxEngineException(ErrorCode.ParseFailed, "mock: unparseable model");
            }
            ModelMarkup markup = new ModelMarkup { Text = MarkupText };
            // Path.GetExtension keeps the dot, e.g. ".OBZ" for "plant.OBZ"; the compare ignores
            // case and the warning shows it lower-cased as ".obz".
            String extension = Path.GetExtension(fileName) ?? String.Empty;
            if (String.Equals(extension, ".obz", StringComparison.OrdinalIgnoreCase)
                || String.Equals(extension, ".obc", StringComparison.OrdinalIgnoreCase))
            {
                markup.Warnings.Add("loaded from Openbox project format ("
                    + extension.ToLowerInvariant() + ") and converted to OBX markup");
            }
            return markup;
        }

        public ModelMarkup ExportMarkup(String modelPath)
        {
            // ReadMarkup supplies the missing/invalid failures and the text; its conversion
            // warning is dropped, as the result carries only the one warning chosen below.
            ModelMarkup markup = ReadMarkup(modelPath);
            String extension = Path.GetExtension(GetFileName(modelPath)) ?? String.Empty;
            // Same project-format test as ReadMarkup: .obz or .obc in any case picks the first
            // warning, any other extension the second.
            Boolean isProject = String.Equals(extension, ".obz", StringComparison.OrdinalIgnoreCase)
                || String.Equals(extension, ".obc", StringComparison.OrdinalIgnoreCase);
            return new ModelMarkup
            {
                Text = markup.Text,
                Warnings = new List<String>
                {
                    isProject
                        ? "the text leaves out what this project holds beyond its model: the "
                          + "diagram layout and display settings. "
                          + "Pasting the text back into Openbox with replace, or saving it as a new "
                          + "project, loses them"
                        : "this is Openbox's rendering of the model, not the file's own text: the "
                          + "layout is Openbox's, and period-override (<p>) lines come back as the IF "
                          + "formulas they stand for"
                }
            };
        }

        public EditResult EditModel(EditRequest request)
        {
            // Reject a missing file the way the real engine does, before planning anything.
            if (!String.IsNullOrEmpty(request.ModelPath))
            {
                // The load is only a check: its snapshot is discarded, and a missing or invalid
                // file throws instead of producing a refusal.
                LoadModel(request.ModelPath);
            }

            EditResult result = new EditResult();

            // Mirror the core's preconditions.
            Boolean hasPatch = !String.IsNullOrWhiteSpace(request.Changes);
            // A path alone passes this test, so renames or deletes can be the only edits.
            if (String.IsNullOrEmpty(request.ModelPath) && !hasPatch)
            {
                result.Refused.Add("nothing to edit: give model_path, changes, or both");
                return result;
            }
            // Checked after the load, so a missing file throws rather than being refused for lack
            // of an output path.
            if (String.IsNullOrEmpty(request.OutputPath) && !request.DryRun)
            {
                result.Refused.Add("output_path is required unless dry_run is set");
                return result;
            }

            // Any non-blank patch reports the same fixed Capacity change from 100 to 120, whatever
            // the patch says.
            if (hasPatch)
            {
                result.ItemChanges.Add(new ItemChangeDto
                {
                    Name = "Capacity",
                    Change = "changed",
                    Before = "<f>[Capacity] = 100 {MW}</f>",
                    After = "<f>[Capacity] = 120 {MW}</f>"
                });
            }
            // Each rename maps old name (key) to new name (value); renames, deletes and report
            // deletes are listed in the order given, after the patch entry.
            foreach (KeyValuePair<String, String> rename in request.Renames)
            {
                result.ItemChanges.Add(new ItemChangeDto { Name = rename.Value, OldName = rename.Key, Change = "renamed" });
            }
            foreach (String item in request.Deletes)
            {
                result.ItemChanges.Add(new ItemChangeDto { Name = item, Change = "removed" });
            }
            foreach (String report in request.ReportDeletes)
            {
                result.ReportChanges.Add(new ReportEditDto { Title = report, Change = "removed" });
            }

            // A patch carrying "critical" adds a new build error; without allow_new_errors it does not save.
            if (hasPatch && request.Changes.IndexOf("critical", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                // The problem is recorded either way; without allow_new_errors the result also
                // gets a refusal and returns unsaved, still listing the planned changes.
                result.NewProblems.Add(new ProblemDto { Severity = "error", ItemName = "Capacity", Message = "mock: a new critical error" });
                if (!request.AllowNewErrors)
                {
                    result.Refused.Add("the edit adds 1 critical validation error(s), which stop the model building: "
                        + "mock: a new critical error @ Capacity. Pass allow_new_errors=true to save anyway");
                    return result;
                }
            }

            // A dry run leaves Saved and OutputPath as constructed; nothing is written to disk in
            // either case.
            if (!request.DryRun)
            {
                result.Saved = true;
                result.OutputPath = request.OutputPath;
            }
            return result;
        }

        public CompileResult Compile(String modelPath, String outputPath, Boolean overwrite)
        {
            // Loading first means missing and invalid names fail before the "noexcel" check, e.g.
            // "missing_noexcel.obx" reports FileNotFound.
            LoadModel(modelPath);
            if (Contains(GetFileName(modelPath), "noexcel"))
            {
                throw new OpenboxEngineException(ErrorCode.ExcelUnavailable, "mock: Excel is not available");
            }
            // With no output path the workbook sits beside the model, e.g. "models/plant.obx"
            // gives "models/plant.xlsx".
            String workbook = outputPath ?? Path.ChangeExtension(modelPath, ".xlsx");
            // Case-insensitive, so a model named "plant.xlsx" with no output path maps onto itself
            // and is rejected.
            if (String.Equals(workbook, modelPath, StringComparison.OrdinalIgnoreCase))
            {
                throw new OpenboxEngineException(ErrorCode.CompileFailed, "mock: output path must not equal the model path");
            }
            // No file is created; the result only reports the path a workbook would have, with a
            // warning saying so.
            return new CompileResult
            {
                WorkbookPath = workbook,
                ElapsedMs = 0,
                Warnings = new List<String> { "mock engine: workbook not created on disk" }
            };
        }

        public IList<SeriesDto> ReadValues(String modelPath, String workbookPath, IReadOnlyList<String> names, String periods, IReadOnlyList<String> elements)
        {
            ModelSnapshot snapshot = LoadModel(modelPath);
            if (Contains(GetFileName(modelPath), "noexcel"))
            {
                throw new OpenboxEngineException(ErrorCode.ExcelUnavailable, "mock: Excel is not available");
            }

            List<String> periodLabels = BuildPeriodLabels();
            Int32 startIndex;
            Int32 endIndex;
            // Periods are parsed before names are checked, so a bad range throws even when names
            // is null.
            ParsePeriods(periods, periodLabels.Count, out startIndex, out endIndex);

            List<SeriesDto> result = new List<SeriesDto>();
            if (names == null)
            {
                return result;
            }
            // Series follow the order of names and one name can add several, one per element; an
            // unknown name throws and the whole call returns nothing.
            foreach (String name in names)
            {
                result.AddRange(ResolveSeriesForName(snapshot, name, periodLabels, startIndex, endIndex, elements));
            }
            return result;
        }

        /// <summary>
        /// The exact, case-sensitive IRR name is answered before any item lookup; any other name
        /// must match an item exactly or NameNotFound is thrown.
        /// </summary>
        private static List<SeriesDto> ResolveSeriesForName(ModelSnapshot snapshot, String name, List<String> periodLabels, Int32 startIndex, Int32 endIndex, IReadOnlyList<String> elements)
        {
            // "Blended equity IRR" is a constant over all periods.
            if (String.Equals(name, "Blended equity IRR", StringComparison.Ordinal))
            {
                return new List<SeriesDto> { BuildConstantSeries(name, BlendedEquityIrr, periodLabels, startIndex, endIndex) };
            }

            ItemDto item = FindItem(snapshot, name);
            if (item == null)
            {
                throw new OpenboxEngineException(ErrorCode.NameNotFound, "Name not found: " + name);
            }
            return BuildSeriesForItem(snapshot, item, periodLabels, startIndex, endIndex, elements);
        }

        /// <summary>
        /// Returns the first exact, case-sensitive match, so later duplicates are never reached; no
        /// match gives null.
        /// </summary>
        private static ItemDto FindItem(ModelSnapshot snapshot, String name)
        {
            foreach (ItemDto item in snapshot.Items)
            {
                if (String.Equals(item.Name, name, StringComparison.Ordinal))
                {
                    return item;
                }
            }
            return null;
        }

        /// <summary>One series for an item without dimensions, otherwise one per element: the given ones, or those of the item's section.</summary>
        private static List<SeriesDto> BuildSeriesForItem(ModelSnapshot snapshot, ItemDto item, List<String> periodLabels, Int32 startIndex, Int32 endIndex, IReadOnlyList<String> elements)
        {
            List<SeriesDto> list = new List<SeriesDto>();
            if (item.Dimensions == null || item.Dimensions.Count == 0)
            {
                list.Add(BuildItemSeries(item, null, 0, periodLabels, startIndex, endIndex));
                return list;
            }

            List<String> names = new List<String>();
            // Caller-given elements are used as they stand, without checking they belong to the
            // item's dimension.
            if (elements != null && elements.Count > 0)
            {
                names.AddRange(elements);
            }
            else
            {
                // Fan out over the dimension's section (the mock uses the first dimension).
                String dimension = item.Dimensions[0];
                // If no array has the dimension's name, or the model has none, names stays empty
                // and the item yields no series.
                if (snapshot.Model != null && snapshot.Model.Arrays != null)
                {
                    foreach (ArrayDto array in snapshot.Model.Arrays)
                    {
                        if (String.Equals(array.Name, dimension, StringComparison.Ordinal))
                        {
                            names.AddRange(array.Elements);
                            break;
                        }
                    }
                }
            }

            // The element's position in this list, not in the section, sets its offset in
            // BuildItemSeries.
            for (Int32 index = 0; index < names.Count; index++)
            {
                list.Add(BuildItemSeries(item, names[index], index, periodLabels, startIndex, endIndex));
            }
            return list;
        }

        private static SeriesDto BuildItemSeries(ItemDto item, String element, Int32 elementIndex, List<String> periodLabels, Int32 startIndex, Int32 endIndex)
        {
            SeriesDto series = new SeriesDto
            {
                Name = item.Name,
                Element = element,
                Units = item.Units,
                Periods = new List<String>(),
                Values = new List<Double?>()
            };
            // An element offset keeps the fan-out rows distinct from each other.
            Double elementOffset = element != null ? elementIndex * 0.5 : 0.0;
            // For example Order 3 at period index 4 (label Q5) as the third element (offset 1.0)
            // gives 3 + 0.04 + 1.0 = 4.04; the first element's offset is 0. The inclusive loop
            // adds nothing when endIndex is below startIndex.
            for (Int32 index = startIndex; index <= endIndex; index++)
            {
                series.Periods.Add(periodLabels[index]);
                series.Values.Add(ComputeValue(item, index) + elementOffset);
            }
            return series;
        }

        private static SeriesDto BuildConstantSeries(String name, Double value, List<String> periodLabels, Int32 startIndex, Int32 endIndex)
        {
            SeriesDto series = new SeriesDto
            {
                Name = name,
                Element = null,
                Units = null,
                Periods = new List<String>(),
                Values = new List<Double?>()
            };
            // Same inclusive walk as BuildItemSeries, so an empty range gives a series with empty
            // lists.
            for (Int32 index = startIndex; index <= endIndex; index++)
            {
                series.Periods.Add(periodLabels[index]);
                series.Values.Add(value);
            }
            return series;
        }

        /// <summary>Balance check is always 0; covenant alert is 1 in period index 4 only; any other item is its order plus 0.01 per period.</summary>
        private static Double ComputeValue(ItemDto item, Int32 periodIndex)
        {
            if (String.Equals(item.Name, "Balance sheet check", StringComparison.Ordinal))
            {
                return 0.0;
            }
            if (String.Equals(item.Name, "Debt covenant alert", StringComparison.Ordinal))
            {
                // Index 4 is the fifth label, Q5.
                return periodIndex == 4 ? 1.0 : 0.0;
            }
            // A missing Order counts as 0; e.g. Order 2 at index 79 (Q80) gives 2.79.
            return item.Order.GetValueOrDefault() + (periodIndex / 100.0);
        }

        private static List<String> BuildPeriodLabels()
        {
            List<String> labels = new List<String>(PeriodCount);
            // List index i holds "Q" + (i+1), so index 0 is Q1.
            for (Int32 index = 1; index <= PeriodCount; index++)
            {
                labels.Add("Q" + index.ToString());
            }
            return labels;
        }

        /// <summary>Parses "all" or "A:B" into zero-based inclusive indices.</summary>
        private static void ParsePeriods(String periods, Int32 totalCount, out Int32 startIndex, out Int32 endIndex)
        {
            // Null, empty or "all" in any case selects every period, index 0 to totalCount-1.
            if (String.IsNullOrEmpty(periods) || String.Equals(periods, "all", StringComparison.OrdinalIgnoreCase))
            {
                startIndex = 0;
                endIndex = totalCount - 1;
                return;
            }
            String[] parts = periods.Split(':');
            Int32 start;
            Int32 end;
            // Both sides must be plain integers, so "Q5:Q8" or a single "5" throws.
            if (parts.Length != 2 || !Int32.TryParse(parts[0], out start) || !Int32.TryParse(parts[1], out end))
            {
                throw new OpenboxEngineException(ErrorCode.Internal, "mock: invalid periods expression '" + periods + "'");
            }
            // Input is one-based: "5:8" gives indices 4 to 7, labels Q5 to Q8.
            startIndex = start - 1;
            endIndex = end - 1;
            // Out-of-range ends are clamped rather than rejected, e.g. "0:100" becomes 0 to 79.
            if (startIndex < 0)
            {
                startIndex = 0;
            }
            if (endIndex > totalCount - 1)
            {
                endIndex = totalCount - 1;
            }
            // An inverted or wholly out-of-range request becomes empty: "8:5" gives 7 to 6, and
            // "90:95" gives 89 to 88 after clamping.
            if (endIndex < startIndex)
            {
                endIndex = startIndex - 1;
            }
        }

        private static String GetFileName(String modelPath)
        {
            return Path.GetFileName(modelPath) ?? String.Empty;
        }

        private static Boolean Contains(String fileName, String token)
        {
            // Matches the token anywhere and in any case, so "Dismissing.obx" also counts as
            // missing.
            return fileName.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private static Boolean StartsWith(String fileName, String prefix)
        {
            return fileName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase);
        }
    }
}
