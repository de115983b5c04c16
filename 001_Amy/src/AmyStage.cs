namespace Amy
{
    /// <summary>
    /// This is the concept of 'stage' - a single execution path is required for the rest of the software,
    /// so we can't switch execution types mid-stream. So we need to set which type of stages we are going to,
    /// so the backend knows what pseudocode it needs to generate, what exceptions to handle, etc.
    /// </summary>
    internal enum AmyStage
    {
        /// <summary>
        /// Being first with no explicit value, this member is zero, so an unset AmyStage defaults
        /// here.
        /// </summary>
        ProcessInitialScope,
        General
    }
}
