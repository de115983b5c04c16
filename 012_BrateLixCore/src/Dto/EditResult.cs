using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// The outcome of an edit_model call: whether and where the model was saved, what was refused,
    /// and the item, report and timeline changes the saved file shows.
    /// </summary>
    public class EditResult
    {
        public bool Saved { get; set; }

        public string OutputPath { get; set; }

        /// <summary>The copy of the file the save replaced, when it replaced one.</summary>
        public string BackupPath { get; set; }

        /// <summary>Why nothing was saved; empty when the edit went through.</summary>
        public List<string> Refused { get; set; } = new List<string>();

        public List<string> Warnings { get; set; } = new List<string>();

        public List<ItemChangeDto> ItemChanges { get; set; } = new List<ItemChangeDto>();

        public List<ReportEditDto> ReportChanges { get; set; } = new List<ReportEditDto>();

        /// <summary>Null unless the edit changed the timeline.</summary>
        public TimelineChangeDto Timeline { get; set; }

        /// <summary>How many problems the model had before the edit.</summary>
        public int ExistingProblems { get; set; }

        /// <summary>Problems the edit adds.</summary>
        public List<ProblemDto> NewProblems { get; set; } = new List<ProblemDto>();
    }

    /// <summary>One report added, changed or removed by an edit, with its text before and after.</summary>
    public class ReportEditDto
    {
        public string Title { get; set; }

        public string Change { get; set; }

        public string Before { get; set; }

        public string After { get; set; }
    }
}
