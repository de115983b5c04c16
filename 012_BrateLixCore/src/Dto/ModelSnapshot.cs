/*
 * Gathers everything read from one model into a single object: source path and encoding, warnings,
 * time and array info, sheets, reports, the flat item list and a combined problem list.
 * Collections start empty so a partly filled snapshot still serializes as empty arrays.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// The full snapshot of an Openbox model file.
    /// </summary>
    public class ModelSnapshot
    {
        public string ModelPath { get; set; }

        public string Encoding { get; set; }

        public List<string> Warnings { get; set; } = new List<string>();

        public ModelInfoDto Model { get; set; }

        public List<SheetDto> Sheets { get; set; } = new List<SheetDto>();

        public List<ReportDto> Reports { get; set; } = new List<ReportDto>();

        public List<ItemDto> Items { get; set; } = new List<ItemDto>();

        public List<ProblemDto> Problems { get; set; } = new List<ProblemDto>();
    }
}
