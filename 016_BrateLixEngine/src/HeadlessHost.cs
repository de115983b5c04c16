using ModelMaker;
using FenbeRo;

namespace BrateLix.Engine
{
    // Process-wide, session-independent init shared by the per-call validate/evaluate.
    // Wires the minimal engine state the node validation path needs. Idempotent.
    internal static class HeadlessHost
    {
        /// <summary>
        /// Static, so it holds across every call in the process; the check-then-set below takes no
        /// lock, so concurrent first calls may both run the setup.
        /// </summary>
        private static bool _initialized;

        // One engine instance per process: serializing every engine-touching call keeps
        // results deterministic and attributes engine faults to a single call.
        public static readonly object EngineLock = new object();

        public static void EnsureInitialized()
        {
            // Suppressed before any engine work so nothing raises dialogs or changes the model
            // while no user is present; on every call, as RoundTrip gives the desktop program
            // its own settings back after each build.
            UIGlobals.SuppressAlerts = true;
            UIGlobals.SuppressAutoFix = true;
            if (_initialized) return;

            // Kept if already set so an existing undo history is left in place; 50 is the depth
            // used otherwise.
            if (UndoManager.Instance == null)
                UndoManager.Instance = new UndoManager(50);

            // Force the lazy options singleton into this session.
            var _ = ModelMakerOptions.Instance;

            // Set only after every step succeeds, so a throw above means the next call retries the
            // whole setup.
            _initialized = true;
        }
    }
}
