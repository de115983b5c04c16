/*
 * Names one report section and its ordered lines, starting with none.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    public class ReportDto
    {
        public string Section { get; set; }

        public List<ReportLineDto> Lines { get; set; } = new List<ReportLineDto>();
    }
}
