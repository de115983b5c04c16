namespace BrateLix.Core
{
    /// <summary>
    /// Shared OBX language constants, kept in one place.
    /// </summary>
    public static class ObxLanguage
    {
        /// <summary>The OBX language version.</summary>
        public const string Version = "0.11";
    }
}
