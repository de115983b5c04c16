using System;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Mock;
using BrateLix.Engine;

namespace BrateLix.Cli
{
    internal static class EngineFactory
    {
        private const string EngineVar = "OPENBOX_ENGINE";
        private const string MockEngineName = "mock";

        /// <summary>
        /// Returns the RealEngine; the OPENBOX_ENGINE=mock env var swaps in the bundled fake engine.
        /// </summary>
        internal static IOpenboxEngine Create()
        {
            var choice = Environment.GetEnvironmentVariable(EngineVar);
            if (string.Equals(choice, MockEngineName, StringComparison.OrdinalIgnoreCase))
            {
                return new MockEngine();
            }
            return new RealEngine();
        }
    }
}
