using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using BrateLix.Core.Tools;

namespace BrateLix.Engine
{
    /// <summary>
    /// Reads OBX text, the tagged text Copy Formulas writes (<c>Commands.CopyFormulasCommand</c>):
    /// <code>
    /// &lt;d&gt;Region&lt;e&gt;North, South&lt;/e&gt;&lt;t&gt;alternatives&lt;/t&gt;&lt;/d&gt;
    /// &lt;s&gt;Time.Parameters&lt;/s&gt;
    /// &lt;f&gt; [DURATION] = 40{}&lt;/f&gt;
    /// &lt;s&gt;Inputs.Costs&lt;ax&gt;Region&lt;/ax&gt;&lt;/s&gt;
    /// &lt;i&gt; [Price]&lt;a&gt;Region&lt;/a&gt;&lt;e&gt;North&lt;/e&gt; = 1,2,3 {USD} constant&lt;/i&gt;
    /// &lt;f&gt; [Sales] = [Price]*[Volume] {USD} &lt;/f&gt;
    /// &lt;s&gt;Income statement&lt;/s&gt;
    /// &lt;r&gt;
    /// &lt;h&gt;Revenue&lt;/h&gt;
    /// Sales
    /// (Costs)
    /// &lt;t&gt;Profit&lt;/t&gt;
    /// &lt;/r&gt;
    /// </code>
    /// A header followed by an &lt;r&gt; block is a report titled by the header; any other header opens a
    /// section. What cannot be read is reported as an error in the warnings, never dropped silently.
    /// </summary>
    internal static class ObxMarkup
    {
        private static readonly Regex SectionHeader = new Regex(@"^<s>(.*?)</s>(.*)$", RegexOptions.Singleline);
        private static readonly Regex AxisTag = new Regex(@"<ax>(.*?)</ax>", RegexOptions.Singleline);
        private static readonly Regex DimensionDeclaration = new Regex(@"<d>(.*?)</d>", RegexOptions.Singleline);
        private static readonly Regex ElementsTag = new Regex(@"<e>(.*?)</e>", RegexOptions.Singleline);
        private static readonly Regex TreatmentTag = new Regex(@"<t>(.*?)</t>", RegexOptions.Singleline);
        private static readonly Regex ApplicableDimsTag = new Regex(@"<a>(.*?)</a>", RegexOptions.Singleline);
        private static readonly Regex PeriodOverrideTag = new Regex(@"<p>(.*?)</p>", RegexOptions.Singleline);
        private static readonly Regex ReportLineTag = new Regex(@"^<(h|sh|t|st)>(.*)</\1>$", RegexOptions.Singleline);
        /// <summary>The units are the last braces of the right-hand side, optionally followed by "constant".</summary>
        private static readonly Regex TrailingUnits = new Regex(@"\{([^{}]*)\}\s*$");
        /// <summary>Where text written on one line holds several elements: before each &lt;s&gt;, &lt;f&gt;, &lt;i&gt;, &lt;d&gt;, &lt;r&gt; and &lt;/r&gt;.</summary>
        private static readonly Regex ElementStart = new Regex(@"(?=<(?:s|f|i|d|r)>)|(?=</r>)");
        /// <summary>Where a report line holds several entries: around each tagged heading, total or subtotal.</summary>
        private static readonly Regex ReportEntryBoundary = new Regex(@"(?=<(?:h|sh|t|st)>)|(?<=</(?:h|sh|t|st)>)");

        /// <summary>Reads the text into its sections, reports and dimension declarations.</summary>
        /// <param name="encoding">The encoding the text was read in, named in the warning for characters it could not carry.</param>
        public static ObxDocument ParseText(string text, string encoding, List<string> warnings)
        {
            ObxDocument doc = new ObxDocument();
            if (string.IsNullOrEmpty(text)) return doc;
            if (text.IndexOf('\uFFFD') >= 0)
                warnings.Add("the text holds characters that could not be read as " + (encoding ?? "text") + " (shown as \uFFFD)");

            Dictionary<string, ObxSection> sectionsByName = new Dictionary<string, ObxSection>(StringComparer.Ordinal);
            ObxSection current = null;
            // A header is only known to open a section once the line after it is not an <r>.
            string pendingName = null;
            List<string> pendingAxis = null;
            ObxReport report = null;
            bool skippingReport = false;

            string[] lines = ElementStart.Replace(text.TrimStart('\uFEFF').Replace("\r\n", "\n").Replace('\r', '\n'), "\n").Split('\n');
            for (int i = 0; i < lines.Length; i++)
            {
                string line = lines[i].Trim();

                if (report != null || skippingReport)
                {
                    int close = line.IndexOf("</r>", StringComparison.Ordinal);
                    string body = close >= 0 ? line.Substring(0, close).Trim() : line;
                    if (report != null && body.Length == 0 && close < 0) report.Lines.Add(ReadReportLine(body));
                    else if (report != null)
                        foreach (string entry in ReportEntryBoundary.Split(body))
                            if (entry.Trim().Length > 0) report.Lines.Add(ReadReportLine(entry.Trim()));
                    if (close >= 0)
                    {
                        if (report != null) TrimBlankLines(report.Lines);
                        report = null;
                        skippingReport = false;
                    }
                    continue;
                }
                if (line.Length == 0) continue;

                if (line.StartsWith("<d>", StringComparison.Ordinal))
                {
                    ReadDimensionDeclaration(line, doc, warnings);
                    continue;
                }

                if (line.StartsWith("<s>", StringComparison.Ordinal))
                {
                    Match header = SectionHeader.Match(line);
                    if (!header.Success)
                    {
                        warnings.Add(LoadWarnings.Error("unreadable section header (no </s>): '" + Snippet(line) + "'"));
                        continue;
                    }
                    if (pendingName != null) current = OpenSection(pendingName, pendingAxis, doc, sectionsByName);
                    pendingName = ReadSectionName(header.Groups[1].Value, out pendingAxis);
                    line = header.Groups[2].Value.Trim();
                    if (line.Length == 0) continue;
                }

                if (line.StartsWith("<r>", StringComparison.Ordinal))
                {
                    if (pendingName == null)
                    {
                        warnings.Add(LoadWarnings.Error("a report block (<r>) has no <s>title</s> line before it; ignored"));
                        skippingReport = true;
                    }
                    else
                    {
                        report = new ObxReport(pendingName);
                        doc.Reports.Add(report);
                        pendingName = null;
                        pendingAxis = null;
                    }
                    // The rest of the line after <r> is the block's first line (or its end).
                    lines[i] = line.Substring(3);
                    i--;
                    continue;
                }

                if (pendingName != null)
                {
                    current = OpenSection(pendingName, pendingAxis, doc, sectionsByName);
                    pendingName = null;
                    pendingAxis = null;
                }
                if (current == null)
                {
                    warnings.Add(LoadWarnings.Error("line before the first <s>section</s> header ignored: '" + Snippet(line) + "'"));
                    continue;
                }
                current.RawLines.Add(line);
            }

            if (pendingName != null) OpenSection(pendingName, pendingAxis, doc, sectionsByName);
            if (report != null)
            {
                TrimBlankLines(report.Lines);
                warnings.Add(LoadWarnings.Error("report '" + report.Title + "': the <r> block has no closing </r>"));
            }
            return doc;
        }

        /// <summary>
        /// Reads one formula or input line, with or without its &lt;f&gt;/&lt;i&gt; tag:
        /// "[Name]&lt;a&gt;D1, D2&lt;/a&gt;&lt;e&gt;E1, E2&lt;/e&gt;&lt;p&gt;3..5&lt;/p&gt; = expression {units} constant".
        /// Returns null for a line without "=", without a name, or with an unreadable &lt;p&gt; window.
        /// </summary>
        public static NameAndFormula ParseNameAndFormula(string line)
        {
            if (line == null) return null;
            string value = StripTag(line.Trim());

            // The tags come out before the split at "=", so their text never joins the name.
            List<string> applicable = null;
            Match dims = ApplicableDimsTag.Match(value);
            if (dims.Success)
            {
                applicable = SplitCommaList(dims.Groups[1].Value);
                value = value.Remove(dims.Index, dims.Length);
            }
            List<string> elements = null;
            Match combo = ElementsTag.Match(value);
            if (combo.Success)
            {
                elements = SplitCommaList(combo.Groups[1].Value);
                value = value.Remove(combo.Index, combo.Length);
            }
            int? overrideStart = null;
            int? overrideEnd = null;
            Match window = PeriodOverrideTag.Match(value);
            if (window.Success)
            {
                if (!ReadOverrideWindow(window.Groups[1].Value, out overrideStart, out overrideEnd)) return null;
                value = value.Remove(window.Index, window.Length);
            }

            int equals = value.IndexOf('=');
            if (equals < 0) return null;
            string name = value.Substring(0, equals).Trim().TrimEnd('*').Trim().Trim('[', ']').Trim();
            if (name.Length == 0) return null;

            string expression = value.Substring(equals + 1).Trim();
            bool isConstant = false;
            if (expression.EndsWith("constant", StringComparison.Ordinal)
                && (expression.Length == "constant".Length || char.IsWhiteSpace(expression[expression.Length - "constant".Length - 1])
                    || expression[expression.Length - "constant".Length - 1] == '}'))
            {
                isConstant = true;
                expression = expression.Substring(0, expression.Length - "constant".Length).TrimEnd();
            }
            string units = "";
            Match unitMatch = TrailingUnits.Match(expression);
            if (unitMatch.Success)
            {
                units = unitMatch.Groups[1].Value.Trim();
                expression = expression.Substring(0, unitMatch.Index).Trim();
            }
            return new NameAndFormula(name, expression, units, isConstant, applicable, elements, overrideStart, overrideEnd);
        }

        private static ObxSection OpenSection(string name, List<string> axis, ObxDocument doc, Dictionary<string, ObxSection> sectionsByName)
        {
            ObxSection section;
            if (!sectionsByName.TryGetValue(name, out section))
            {
                section = new ObxSection(name);
                sectionsByName[name] = section;
                doc.Sections.Add(section);
            }
            // The first <ax> a section is given stands; a later one that differs is only flagged.
            if (axis != null)
            {
                if (section.AxisDimensionNames == null) section.AxisDimensionNames = axis;
                else if (!new HashSet<string>(section.AxisDimensionNames, StringComparer.OrdinalIgnoreCase).SetEquals(axis))
                    section.HasConflictingAxisDeclaration = true;
            }
            return section;
        }

        /// <summary>The header's name without its &lt;ax&gt; tag; the tag's dimension names, or null for none.</summary>
        private static string ReadSectionName(string headerText, out List<string> axis)
        {
            axis = null;
            Match m = AxisTag.Match(headerText);
            if (!m.Success) return headerText.Trim();
            List<string> names = SplitCommaList(m.Groups[1].Value);
            if (names.Count > 0) axis = names;
            return AxisTag.Replace(headerText, string.Empty).Trim();
        }

        private static ObxReportLine ReadReportLine(string text)
        {
            Match m = ReportLineTag.Match(text);
            if (!m.Success) return new ObxReportLine(text, ObxReportLineKind.Plain);
            ObxReportLineKind kind;
            switch (m.Groups[1].Value)
            {
                case "h": kind = ObxReportLineKind.Header; break;
                case "sh": kind = ObxReportLineKind.SubHeader; break;
                case "t": kind = ObxReportLineKind.Total; break;
                default: kind = ObxReportLineKind.SubTotal; break;
            }
            return new ObxReportLine(m.Groups[2].Value.Trim(), kind);
        }

        /// <summary>Blank lines around a block's lines are layout; only those between lines are kept.</summary>
        private static void TrimBlankLines(List<ObxReportLine> lines)
        {
            while (lines.Count > 0 && IsBlank(lines[0])) lines.RemoveAt(0);
            while (lines.Count > 0 && IsBlank(lines[lines.Count - 1])) lines.RemoveAt(lines.Count - 1);
        }

        private static bool IsBlank(ObxReportLine line)
        {
            return line.Kind == ObxReportLineKind.Plain && line.Text.Length == 0;
        }

        private static void ReadDimensionDeclaration(string line, ObxDocument doc, List<string> warnings)
        {
            Match declaration = DimensionDeclaration.Match(line);
            string body = declaration.Success ? declaration.Groups[1].Value : line.Substring(3);
            Match elements = ElementsTag.Match(body);
            if (!declaration.Success || !elements.Success)
            {
                warnings.Add(LoadWarnings.Error("malformed dimension declaration (expected <d>Name<e>A, B</e></d>): '" + Snippet(line) + "'"));
                return;
            }
            string name = body.Substring(0, elements.Index).Trim();
            if (name.Length == 0)
            {
                warnings.Add(LoadWarnings.Error("dimension declaration without a name: '" + Snippet(line) + "'"));
                return;
            }
            List<string> elementTexts = SplitCommaList(elements.Groups[1].Value);
            if (elementTexts.Count == 0)
            {
                warnings.Add(LoadWarnings.Error("dimension '" + name + "' is declared with no elements; skipped"));
                return;
            }
            Match treatment = TreatmentTag.Match(body, elements.Index + elements.Length);
            doc.Dimensions.Add(new ObxDimensionDeclaration(name, elementTexts,
                treatment.Success ? treatment.Groups[1].Value.Trim() : null));
        }

        /// <summary>"3..5" is periods 3 to 5, "7" period 7 alone; periods count from 1.</summary>
        private static bool ReadOverrideWindow(string body, out int? start, out int? end)
        {
            start = null;
            end = null;
            string[] parts = body.Split(new[] { ".." }, StringSplitOptions.None);
            int lo, hi;
            if (parts.Length == 1 && int.TryParse(parts[0].Trim(), out lo) && lo >= 1)
                hi = lo;
            else if (!(parts.Length == 2 && int.TryParse(parts[0].Trim(), out lo) && int.TryParse(parts[1].Trim(), out hi) && lo >= 1 && hi >= lo))
                return false;
            start = lo;
            end = hi;
            return true;
        }

        /// <summary>Takes off an enclosing &lt;f&gt;...&lt;/f&gt; or &lt;i&gt;...&lt;/i&gt;.</summary>
        private static string StripTag(string line)
        {
            foreach (string tag in new[] { "f", "i" })
            {
                if (!line.StartsWith("<" + tag + ">", StringComparison.Ordinal)) continue;
                line = line.Substring(tag.Length + 2);
                if (line.EndsWith("</" + tag + ">", StringComparison.Ordinal)) line = line.Substring(0, line.Length - tag.Length - 3);
                return line.Trim();
            }
            return line;
        }

        private static List<string> SplitCommaList(string text)
        {
            return text.Split(',').Select(x => x.Trim()).Where(x => x.Length > 0).ToList();
        }

        private static string Snippet(string line)
        {
            return line.Length > 80 ? line.Substring(0, 80) : line;
        }
    }
}
