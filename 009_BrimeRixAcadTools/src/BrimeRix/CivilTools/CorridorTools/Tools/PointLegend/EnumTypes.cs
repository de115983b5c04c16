namespace BrimeRix.CivilTools.CorridorTools.Tools.PointLegend
{
    /// <summary>
    /// Type of legend to create and the data to use.
    /// Which should used as base for creating legend.
    /// </summary>
    public enum LegendType
    {
        /// <summary>
        /// Blocks are used as legend symbols
        /// </summary>
        Blocks,

        /// <summary>
        /// Linetypes are used as legend symbols
        /// </summary>
        Lines,

        /// <summary>
        /// Hatches are used as legend symbols
        /// </summary>
        Hatches,

        /// <summary>
        /// COGO points are the base for a legend
        /// </summary>
        COGO
    }

    /// <summary>
    /// How to select objects for legend base
    /// </summary>
    public enum LegendSelectionType
    {
        /// <summary>
        /// Takes every candidate object without asking the user to pick.
        /// </summary>
        All,

        /// <summary>
        /// Selection is limited by two points the user picks.
        /// </summary>
        TwoPoints,

        /// <summary>
        /// Uses an explicit list of objects.
        /// </summary>
        ObjectList,

        /// <summary>
        /// Selection is limited to what a viewport shows.
        /// </summary>
        ViewPort
    }
}
