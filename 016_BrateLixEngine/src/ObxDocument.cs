using System.Collections.Generic;

namespace BrateLix.Engine
{
    /// <summary>
    /// OBX text read into its parts (see <see cref="ObxMarkup"/>): the &lt;d&gt; dimension
    /// declarations, the &lt;s&gt; sections with their formula lines, and the &lt;r&gt; reports,
    /// each in the order the text gives them.
    /// </summary>
    internal sealed class ObxDocument
    {
        public List<ObxSection> Sections { get; } = new List<ObxSection>();
        public List<ObxReport> Reports { get; } = new List<ObxReport>();
        public List<ObxDimensionDeclaration> Dimensions { get; } = new List<ObxDimensionDeclaration>();
    }

    /// <summary>
    /// A section, "&lt;s&gt;Sheet.Sub&lt;ax&gt;Dim1, Dim2&lt;/ax&gt;&lt;/s&gt;", and the lines under it. A header
    /// repeated further on (Copy Formulas writes a group's header again after its subgroups)
    /// adds its lines to the same section.
    /// </summary>
    internal sealed class ObxSection
    {
        public ObxSection(string name)
        {
            Name = name;
        }

        /// <summary>The dotted group path, without the &lt;ax&gt; tag.</summary>
        public string Name { get; }
        /// <summary>Every non-blank line under the header, trimmed, tags and all.</summary>
        public List<string> RawLines { get; } = new List<string>();
        /// <summary>The dimensions named by the first &lt;ax&gt; tag; null when the section has none.</summary>
        public List<string> AxisDimensionNames { get; set; }
        /// <summary>True when a repeated header names other &lt;ax&gt; dimensions than the first.</summary>
        public bool HasConflictingAxisDeclaration { get; set; }
    }

    /// <summary>A report: "&lt;s&gt;Title&lt;/s&gt;" followed by an "&lt;r&gt;...&lt;/r&gt;" block of lines.</summary>
    internal sealed class ObxReport
    {
        public ObxReport(string title)
        {
            Title = title;
        }

        public string Title { get; }
        public List<ObxReportLine> Lines { get; } = new List<ObxReportLine>();
    }

    /// <summary>
    /// One line of a report block: &lt;h&gt; heading, &lt;sh&gt; subheading, &lt;t&gt; total, &lt;st&gt; subtotal,
    /// or a plain item name ("(Name)" turns its sign). An empty text is a blank line.
    /// </summary>
    internal sealed class ObxReportLine
    {
        public ObxReportLine(string text, ObxReportLineKind kind)
        {
            Text = text;
            Kind = kind;
        }

        /// <summary>The line's text without its tag.</summary>
        public string Text { get; }
        public ObxReportLineKind Kind { get; }
    }

    /// <summary>A dimension declaration: "&lt;d&gt;Name&lt;e&gt;A, B, C&lt;/e&gt;&lt;t&gt;alternatives&lt;/t&gt;&lt;/d&gt;".</summary>
    internal sealed class ObxDimensionDeclaration
    {
        public ObxDimensionDeclaration(string name, List<string> elementTexts, string treatmentText)
        {
            Name = name;
            ElementTexts = elementTexts;
            TreatmentText = treatmentText;
        }

        public string Name { get; }
        /// <summary>The element names in &lt;e&gt;, in order, trimmed.</summary>
        public List<string> ElementTexts { get; }
        /// <summary>The text of the optional &lt;t&gt; tag (segments or alternatives); null without one.</summary>
        public string TreatmentText { get; }
    }
}
