using System;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Mock;
#if REAL_ENGINE
using BrateLix.Engine;
#endif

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
#if REAL_ENGINE
            return new RealEngine();
#else
            // A build without the real engine (-p:BrateLixRealEngine=false) says so instead of
            // answering for a model it cannot read.
            throw new OpenboxEngineException(ErrorCode.Internal,
                "this build of bratelix has no real engine (built with BrateLixRealEngine=false); set "
                + EngineVar + "=" + MockEngineName + " for the bundled test engine");
#endif
        }
    }
}
