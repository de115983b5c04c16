using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>The outline tool's answer: the model's sheets, sections and reports, with totals.</summary>
    public class OutlineResult
    {
        public List<string> Warnings { get; set; } = new List<string>();

        public ModelInfoDto Model { get; set; }

        public List<SheetDto> Sheets { get; set; } = new List<SheetDto>();

        public List<ReportDto> Reports { get; set; } = new List<ReportDto>();

        public OutlineTotalsDto Totals { get; set; }
    }

    /// <summary>The get_items tool's answer: one page of items and the count of all that matched.</summary>
    public class GetItemsResult
    {
        public List<string> Warnings { get; set; } = new List<string>();

        public List<ItemDto> Items { get; set; } = new List<ItemDto>();

        public int Total { get; set; }

        public int Limit { get; set; }

        public int Offset { get; set; }
    }

    /// <summary>The get_values tool's answer: one series per requested item.</summary>
    public class GetValuesResult
    {
        public List<SeriesDto> Series { get; set; } = new List<SeriesDto>();
    }

    /// <summary>The export_markup tool's answer: the text inline, or the file it was written to.</summary>
    public class ExportMarkupResult
    {
        public List<string> Warnings { get; set; } = new List<string>();

        public int Lines { get; set; }

        public int Characters { get; set; }

        /// <summary>The text itself; null when it was written to OutputPath.</summary>
        public string Markup { get; set; }

        public string OutputPath { get; set; }
    }

    /// <summary>The open_in_openbox tool's answer: what the live session said to each step.</summary>
    public class OpenInOpenboxResult
    {
        public List<string> Warnings { get; set; } = new List<string>();

        public bool Loaded { get; set; }

        public bool Replaced { get; set; }

        public bool PreviewRendered { get; set; }

        public string LoadMessage { get; set; }

        public string FocusMessage { get; set; }

        public string PreviewMessage { get; set; }

        public string Issues { get; set; }
    }
}
