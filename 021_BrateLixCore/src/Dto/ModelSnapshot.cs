/*
 * One complete view of a model: source path and encoding, model settings, sheets, reports, items
 * and problems, plus warnings; every list starts empty instead of null.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    public class ModelSnapshot
    {
        public string ModelPath { get; set; }
        public string Encoding { get; set; }
        public ModelInfoDto Model { get; set; }
        public List<string> Warnings { get; set; } = new List<string>();
        public List<SheetDto> Sheets { get; set; } = new List<SheetDto>();
        public List<ReportDto> Reports { get; set; } = new List<ReportDto>();
        public List<ItemDto> Items { get; set; } = new List<ItemDto>();
        public List<ProblemDto> Problems { get; set; } = new List<ProblemDto>();
    }
}
