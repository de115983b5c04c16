namespace BrateLix.Core
{
    /// <summary>
    /// The openbox language version.
    /// </summary>
    public static class ObxLanguage
    {
        /// <summary>
        /// Language version the server declares for the .obx text it handles.
        /// </summary>
        public const string Version = "0.8";
    }
}
