/*
 * A report section as an ordered list of lines, each a name with an optional marker string.
 */
using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    public class ReportDto
    {
        public string Section { get; set; }
        public List<ReportLineDto> Lines { get; set; } = new List<ReportLineDto>();
    }

    public class ReportLineDto
    {
        public string Name { get; set; }
        public string Marker { get; set; }
    }
}
