using System.Collections.Generic;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// One sheet of the model (a top-level group): its name, its flags and its sections.
    /// </summary>
    public class SheetDto
    {
        public string Name { get; set; }

        public List<string> Flags { get; set; } = new List<string>();

        public List<SectionDto> Sections { get; set; } = new List<SectionDto>();
    }
}
