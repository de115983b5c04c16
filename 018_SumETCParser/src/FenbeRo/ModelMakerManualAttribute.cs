using System;

namespace FenbeRo
{
    /// <summary>
    /// Marks code that the ModelMaker manual describes. MultiCellRangeParser imports it with
    /// "using static"; no code reads a member of it.
    /// </summary>
    [AttributeUsage(AttributeTargets.All, AllowMultiple = true)]
    public class ModelMakerManualAttribute : Attribute
    {
    }
}
