using System;
using BrateLix.Core.Abstractions;

namespace BrateLix.Cli
{
    /// <summary>
    /// The production wiring for the <c>live_*</c> tools. The pipe name defaults to a well-known
    /// name; OPENBOX_LIVE_PIPE overrides it.
    /// </summary>
    internal static class LiveSessionBridgeFactory
    {
        private const string DefaultPipeName = "BrateLix";
        private const string PipeNameVar = "OPENBOX_LIVE_PIPE";

        /// <summary>
        /// An empty variable counts as unset and falls back to the default pipe name.
        /// </summary>
        internal static ILiveSessionBridge Create()
        {
            var configured = Environment.GetEnvironmentVariable(PipeNameVar);
            return new NamedPipeLiveSessionBridge(
                string.IsNullOrEmpty(configured) ? DefaultPipeName : configured);
        }
    }
}
