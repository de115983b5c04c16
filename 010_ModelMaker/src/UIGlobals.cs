namespace ModelMaker
{
    public sealed class UIGlobals
    {
        public static bool SuppressAlerts { get; set; }
        public static bool SuppressAutoFix { get; set; }

        /// <summary>
        /// Forwards to UpdateFlags.PauseUpdates, so both properties share one value.
        /// </summary>
        public static bool PauseUpdates { 
            get { return UpdateFlags.PauseUpdates; }
            set { UpdateFlags.PauseUpdates = value; }
        }

        /// <summary>
        /// This variable prevents a feature in the making. Do not use in production.
        /// </summary>
        public static bool ExportingToJSon { get; set; }
    }
}
