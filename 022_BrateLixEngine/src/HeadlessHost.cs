using ModelMaker;

namespace BrateLix.Engine
{
    /// <summary>
    /// Process-wide one-time wiring of globals normally provided by the WinForms shell.
    /// Must run before any engine or core call.
    /// </summary>
    internal static class HeadlessHost
    {
        /// <summary>
        /// Not guarded by EngineLock or any other lock, so concurrent first calls can each run the
        /// setup below.
        /// </summary>
        private static bool _initialized;

        public static void EnsureInitialized()
        {
            // Later calls return immediately; the flag is set only after every step below has
            // completed.
            if (_initialized) return;

            // Suppress modal dialogs and autofix.
            UIGlobals.SuppressAlerts = true;
            UIGlobals.SuppressAutoFix = true;

            // The undo singleton must exist before any engine call that records undo state.
            if (UndoManager.Instance == null)
            {
                // Created only when no instance exists yet, so an undo manager set up by the host
                // is left in place.
                UndoManager.Instance = new UndoManager(50);
            }

            // Touch the options singleton so its defaults load up front.
            var _ = FenbeRo.ModelMakerOptions.Instance;

            _initialized = true;
        }

        /// <summary>
        /// Global engine lock. The engine is not safe for concurrent use.
        /// </summary>
        public static readonly object EngineLock = new object();
    }
}
