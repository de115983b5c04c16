using System;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Raised by tool handlers when the caller supplied bad arguments (missing, the wrong type,
    /// or an unknown enum). The registry converts this into an InvalidParams protocol error.
    /// </summary>
    public sealed class ToolArgumentException : Exception
    {
        /// <summary>
        /// This is the only exception Wrap rethrows, so it is how a handler signals a caller
        /// mistake rather than a failure.
        /// </summary>
        public ToolArgumentException(string message) : base(message) { }
    }
}
