using System;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// Thrown when a tool call's arguments are missing, malformed, or fail validation.
    /// </summary>
    public sealed class ToolArgumentException : Exception
    {
        /// <summary>Creates the exception with a message describing why the arguments were rejected.</summary>
        public ToolArgumentException(string message) : base(message)
        {
        }
    }
}
