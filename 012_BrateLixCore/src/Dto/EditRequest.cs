/*
 * Holds one edit request as plain settable properties: strings for the model path, output path and
 * changes, lists of renames and deletes for items, sections and reports, and three switches. The
 * list properties start empty so callers can append without null checks, while strings default to
 * null and switches to false.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// The manipulation request carried by the "apply_edit" tool.
    /// </summary>
    public class EditRequest
    {
        public string ModelPath { get; set; }

        public string Changes { get; set; }

        public List<KeyValuePair<string, string>> Renames { get; set; } = new List<KeyValuePair<string, string>>();

        public List<string> Deletes { get; set; } = new List<string>();

        public List<KeyValuePair<string, string>> SectionRenames { get; set; } = new List<KeyValuePair<string, string>>();

        public List<string> SectionDeletes { get; set; } = new List<string>();

        public List<string> ReportDeletes { get; set; } = new List<string>();

        public string OutputPath { get; set; }

        public bool Overwrite { get; set; }

        public bool DryRun { get; set; }

        public bool AllowNewErrors { get; set; }
    }
}
