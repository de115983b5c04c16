using System;
using System.Collections.Generic;
using System.IO;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Mock
{
    /// <summary>
    /// Test engine. It chooses its fixture from the model file name alone, never reads an actual
    /// model file, and fakes the behavior a real engine would provide.
    /// </summary>
    public sealed class MockEngine : IOpenboxEngine
    {
        /// <summary>Number of quarterly periods in the mock horizon.</summary>
        private const int PeriodCount = 80;

        /// <summary>
        /// Constant value returned for every period of the synthetic Blended equity IRR series, so
        /// automated runs can assert a deterministic value.
        /// </summary>
        private const double BlendedEquityIrr = 0.1042;

        /// <summary>
        /// Fails for file names containing "missing" or "invalid"; otherwise returns the v2
        /// fixture for names containing "v2" or starting with "b.", and the base fixture else.
        /// </summary>
        public ModelSnapshot LoadModel(string modelPath)
        {
            // Only the file name is inspected, so directories containing "missing" or "v2" do not
            // affect the choice.
            string fileName = GetFileName(modelPath);

            // Checked before "invalid", so a name containing both reports file not found.
            if (Contains(fileName, "missing"))
            {
                throw new OpenboxEngineException(ErrorCode.FileNotFound, "Model file not found: " + modelPath);
            }

            if (Contains(fileName, "invalid"))
            {
                throw new OpenboxEngineException(ErrorCode.ParseFailed, "mock: unparseable model");
            }

            ModelSnapshot snapshot;
            // The "b." prefix test is case-insensitive, so "B.model" also selects the v2 fixture.
            if (Contains(fileName, "v2") || StartsWith(fileName, "b."))
            {
                snapshot = MockModels.SolarPvV2();
            }
            else
            {
                snapshot = MockModels.SolarPv();
            }

            // The fixture is overwritten with the caller's path so responses echo back what was
            // requested.
            snapshot.ModelPath = modelPath;
            return snapshot;
        }

        /// <summary>Writes nothing to disk but returns the path a real workbook would land at.</summary>
        public CompileResult Compile(string modelPath, string outputPath, bool overwrite)
        {
            // A model must resolve first, exactly as it would in the real engine, so a missing
            // model still fails here before any output-path reasoning happens.
            LoadModel(modelPath);

            string fileName = GetFileName(modelPath);
            if (Contains(fileName, "noexcel"))
            {
                throw new OpenboxEngineException(ErrorCode.ExcelUnavailable, "mock: Excel is not available");
            }

            // Without an output path the workbook lands beside the model, e.g. "C:\m\a.obx"
            // becomes "C:\m\a.xlsx".
            string resolvedOutputPath = outputPath ?? Path.ChangeExtension(modelPath, ".xlsx");

            // The generated workbook must never take the place of the model file itself.
            if (string.Equals(resolvedOutputPath, modelPath, StringComparison.OrdinalIgnoreCase))
            {
                throw new OpenboxEngineException(
                    ErrorCode.CompileFailed, "mock: output path must not equal the model path");
            }

            return new CompileResult
            {
                WorkbookPath = resolvedOutputPath,
                ElapsedMs = 0,
                Warnings = new List<string> { "mock engine: workbook not created on disk" }
            };
        }

        /// <summary>
        /// Returns a fabricated series per requested name, honoring a resolvable <c>periods</c>
        /// window and, for items with a non-empty element axis, one series per element in
        /// declared order (any caller-pinned <c>elements</c> subset overrides that).
        /// </summary>
        public IList<SeriesDto> ReadValues(
            string modelPath, string workbookPath, IReadOnlyList<string> names, string periods, IReadOnlyList<string> elements)
        {
            ModelSnapshot snapshot = LoadModel(modelPath);

            // Checked after LoadModel so file-not-found and parse errors take precedence over
            // Excel being unavailable.
            if (Contains(GetFileName(modelPath), "noexcel"))
            {
                throw new OpenboxEngineException(ErrorCode.ExcelUnavailable, "mock: Excel is not available");
            }

            List<string> periodLabels = BuildPeriodLabels();
            // Parsed before the names check, so a malformed periods expression fails even when
            // names is null.
            ParsePeriods(periods, periodLabels.Count, out int startIndex, out int endIndex);

            List<SeriesDto> result = new List<SeriesDto>();

            if (names == null)
            {
                return result;
            }

            foreach (string name in names)
            {
                result.AddRange(ResolveSeriesForName(snapshot, name, periodLabels, startIndex, endIndex, elements));
            }

            return result;
        }

        /// <summary>
        /// Resolves one item name to its fabricated series: the synthetic IRR-style scalar is a
        /// single series; a real item with a non-empty element axis fans out to one series per
        /// element; an item with no element axis stays a single series with <c>Element</c>
        /// absent. Throws the contract's <see cref="ErrorCode.NameNotFound"/> for a name that
        /// matches neither.
        /// </summary>
        private static List<SeriesDto> ResolveSeriesForName(
            ModelSnapshot snapshot, string name, List<string> periodLabels, int startIndex, int endIndex,
            IReadOnlyList<string> elements)
        {
            // This name is served before item lookup, so it resolves even though no fixture item
            // is named that.
            if (string.Equals(name, "Blended equity IRR", StringComparison.Ordinal))
            {
                return new List<SeriesDto> { BuildConstantSeries(name, BlendedEquityIrr, periodLabels, startIndex, endIndex) };
            }

            ItemDto matchedItem = FindItem(snapshot, name);
            if (matchedItem == null)
            {
                throw new OpenboxEngineException(ErrorCode.NameNotFound, "Name not found: " + name);
            }

            return BuildSeriesForItem(snapshot, matchedItem, periodLabels, startIndex, endIndex, elements);
        }

        private static ItemDto FindItem(ModelSnapshot snapshot, string name)
        {
            foreach (ItemDto item in snapshot.Items)
            {
                if (string.Equals(item.Name, name, StringComparison.Ordinal))
                {
                    return item;
                }
            }

            return null;
        }

        /// <summary>
        /// Builds a real item's series: one per element of its declared outermost axis (or
        /// the caller's <c>elements</c> subset) when the item has any
        /// element axis, else a single element-less series. Every fanned-out series carries the
        /// same base value shifted by a small deterministic per-element offset, so the
        /// per-element rows can be told apart by value.
        /// </summary>
        private static List<SeriesDto> BuildSeriesForItem(
            ModelSnapshot snapshot, ItemDto item, List<string> periodLabels, int startIndex, int endIndex,
            IReadOnlyList<string> elements)
        {
            List<SeriesDto> result = new List<SeriesDto>();

            if (item.Dimensions == null || item.Dimensions.Count == 0)
            {
                result.Add(BuildItemSeries(item, null, 0, periodLabels, startIndex, endIndex));
                return result;
            }

            List<string> elementsToEmit = new List<string>();
            // Caller elements are emitted as given, without checking they belong to the item's
            // axis.
            if (elements != null && elements.Count > 0)
            {
                elementsToEmit.AddRange(elements);
            }
            else
            {
                string outermostAxisName = item.Dimensions[0];
                if (snapshot.Model != null && snapshot.Model.Arrays != null)
                {
                    foreach (ArrayDto array in snapshot.Model.Arrays)
                    {
                        if (string.Equals(array.Name, outermostAxisName, StringComparison.Ordinal))
                        {
                            // If the outermost axis is not among the model's arrays, no elements
                            // are found and the item yields an empty result list rather than one
                            // series.
                            elementsToEmit.AddRange(array.Elements);
                            break;
                        }
                    }
                }
            }

            for (int elementIndex = 0; elementIndex < elementsToEmit.Count; elementIndex++)
            {
                result.Add(BuildItemSeries(item, elementsToEmit[elementIndex], elementIndex, periodLabels, startIndex, endIndex));
            }

            return result;
        }

        private static SeriesDto BuildItemSeries(
            ItemDto item, string element, int elementIndex, List<string> periodLabels, int startIndex, int endIndex)
        {
            SeriesDto series = new SeriesDto
            {
                Name = item.Name,
                Element = element,
                Units = item.Units,
                Periods = new List<string>(),
                Values = new List<double?>()
            };

            // Offset grows by 0.5 per element position, e.g. the third element adds 1.0 to every
            // value.
            double elementOffset = element != null ? elementIndex * 0.5 : 0.0;
            for (int periodIndex = startIndex; periodIndex <= endIndex; periodIndex++)
            {
                series.Periods.Add(periodLabels[periodIndex]);
                series.Values.Add(ComputeValue(item, periodIndex) + elementOffset);
            }

            return series;
        }

        private static SeriesDto BuildConstantSeries(
            string name, double value, List<string> periodLabels, int startIndex, int endIndex)
        {
            SeriesDto series = new SeriesDto
            {
                Name = name,
                Element = null,
                Units = null,
                Periods = new List<string>(),
                Values = new List<double?>()
            };

            for (int periodIndex = startIndex; periodIndex <= endIndex; periodIndex++)
            {
                series.Periods.Add(periodLabels[periodIndex]);
                series.Values.Add(value);
            }

            return series;
        }

        private static double ComputeValue(ItemDto item, int periodIndex)
        {
            if (string.Equals(item.Name, "Balance sheet check", StringComparison.Ordinal))
            {
                return 0.0;
            }

            if (string.Equals(item.Name, "Debt covenant alert", StringComparison.Ordinal))
            {
                // Indicator that spikes at one period so a nonzero value shows up in the trace.
                return periodIndex == 4 ? 1.0 : 0.0;
            }

            // Per-item base plus a small increasing per-period offset, so every item's trace
            // stays distinguishable from the next one over the same period range.
            return item.Order.GetValueOrDefault() + (periodIndex / 100.0);
        }

        private static List<string> BuildPeriodLabels()
        {
            List<string> labels = new List<string>(PeriodCount);
            for (int index = 1; index <= PeriodCount; index++)
            {
                // Labels are one-based, "Q1" through "Q80", while indexes into this list are
                // zero-based.
                labels.Add("Q" + index);
            }

            return labels;
        }

        /// <summary>
        /// Resolves the <c>periods</c> expression to concrete start/end indexes over the period
        /// axis: blank or <c>"all"</c> means the full horizon, and a bounded <c>"start:end"</c>
        /// clamps start at 1 and end at the period count (or produces an empty window when end
        /// falls below start). Any other expression is rejected with
        /// <see cref="ErrorCode.Internal"/>.
        /// </summary>
        private static void ParsePeriods(string periods, int totalCount, out int startIndex, out int endIndex)
        {
            if (string.IsNullOrEmpty(periods) || string.Equals(periods, "all", StringComparison.OrdinalIgnoreCase))
            {
                startIndex = 0;
                endIndex = totalCount - 1;
                return;
            }

            string[] parts = periods.Split(':');
            // Only the "start:end" form with two integers is accepted; "5", "1:2:3" or "a:b" all
            // throw.
            if (parts.Length != 2 || !int.TryParse(parts[0], out int start) || !int.TryParse(parts[1], out int end))
            {
                throw new OpenboxEngineException(ErrorCode.Internal, "mock: invalid periods expression '" + periods + "'");
            }

            // The expression is one-based and inclusive: "2:4" selects indexes 1 through 3, labels
            // Q2 to Q4.
            startIndex = start - 1;
            endIndex = end - 1;
            if (startIndex < 0) startIndex = 0;
            if (endIndex > totalCount - 1) endIndex = totalCount - 1;
            // An inverted range becomes end = start - 1, so the period loops run zero times and
            // series come back empty.
            if (endIndex < startIndex) endIndex = startIndex - 1;
        }

        private static string GetFileName(string modelPath)
        {
            // Never returns null, so the substring tests below always have a string to search.
            return Path.GetFileName(modelPath) ?? string.Empty;
        }

        /// <summary>
        /// Ordinal case-insensitive substring test. The .NET Framework 4.8 reference assemblies
        /// this library compiles against lack the string.Contains overload taking a
        /// StringComparison, so the IndexOf form is used instead.
        /// </summary>
        private static bool Contains(string fileName, string token)
        {
            return fileName.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Ordinal case-insensitive prefix test.
        /// </summary>
        private static bool StartsWith(string fileName, string prefix)
        {
            return fileName.StartsWith(prefix, StringComparison.OrdinalIgnoreCase);
        }
    }
}
