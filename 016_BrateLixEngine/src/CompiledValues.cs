using System.Collections.Generic;
using ModelMaker;

namespace BrateLix.Engine
{
    /// <summary>Values from the calculation engine.</summary>
    internal sealed class CompiledValues
    {
        /// <summary>Path of the workbook the values belong to.</summary>
        public string WorkbookPath;

        /// <summary>The timeline's period labels.</summary>
        public string[] PeriodLabels;

        /// <summary>Values by item name.</summary>
        public Dictionary<string, List<HeadlessSeries>> ByName;

        /// <summary>Calculation warnings to surface with the tool response.</summary>
        public List<string> Warnings;
    }
}
