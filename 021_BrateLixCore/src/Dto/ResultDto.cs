/*
 * Result shapes for compiling a workbook and for diffing two models, where a diff is broken down
 * per section into added, removed, changed and moved item names.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BrateLix.Core.Dto
{
    public class CompileResult
    {
        public string WorkbookPath { get; set; }
        public long ElapsedMs { get; set; }
        public List<string> Warnings { get; set; } = new List<string>();
    }

    public class DiffResult
    {
        /// <summary>
        /// Unlike the other lists here this one has no initialiser, so it is null until assigned.
        /// </summary>
        public List<ValueChangeDto> ValueChanges { get; set; }
        public List<string> Warnings { get; set; } = new List<string>();
        public List<SectionDiffDto> Sections { get; set; } = new List<SectionDiffDto>();
        public List<ReportChangeDto> ReportChanges { get; set; } = new List<ReportChangeDto>();
    }

    public class SectionDiffDto
    {
        public string SectionPath { get; set; }
        public List<string> Added { get; set; } = new List<string>();
        public List<string> Removed { get; set; } = new List<string>();
        public List<ChangedItemDto> Changed { get; set; } = new List<ChangedItemDto>();
        public List<MovedItemDto> Moved { get; set; } = new List<MovedItemDto>();
    }

    /// <summary>
    /// One field change on a named item, with its before and after values held as strings.
    /// </summary>
    public class ChangedItemDto
    {
        public string Name { get; set; }
        public string Field { get; set; }
        public string Before { get; set; }
        public string After { get; set; }
    }
}
