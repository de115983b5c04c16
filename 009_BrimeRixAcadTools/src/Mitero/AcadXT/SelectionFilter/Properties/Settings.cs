/*
 * Stores the selection filter's per-user values through ApplicationSettingsBase. Each property
 * reads and writes the indexer under its own name, and the DefaultSettingValue applies until a
 * value is set. Values are kept between sessions only after Save is called.
 */
using System.Configuration;

namespace Mitero.AcadXT.SelectionFilter.Properties
{
    /// <summary>The selection filter's user settings: window size, grouping and the visible-only choice.</summary>
    public sealed class Settings : ApplicationSettingsBase
    {
        /// <summary>
        /// Synchronized wraps the one shared instance, so access to it is thread-safe.
        /// </summary>
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());

        /// <summary>
        /// True by default.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("True")]
        public bool SelectOnlyVisible
        {
            get => (bool)this[nameof(SelectOnlyVisible)];
            set => this[nameof(SelectOnlyVisible)] = value;
        }

        /// <summary>
        /// The width and height default to 0 until a size is stored.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("0")]
        public int SelectionFilterFormWidth
        {
            get => (int)this[nameof(SelectionFilterFormWidth)];
            set => this[nameof(SelectionFilterFormWidth)] = value;
        }

        [UserScopedSetting, DefaultSettingValue("0")]
        public int SelectionFilterFormHeight
        {
            get => (int)this[nameof(SelectionFilterFormHeight)];
            set => this[nameof(SelectionFilterFormHeight)] = value;
        }

        /// <summary>
        /// Defaults to 0, the first entry.
        /// </summary>
        [UserScopedSetting, DefaultSettingValue("0")]
        public int GroupingSelectedIndex
        {
            get => (int)this[nameof(GroupingSelectedIndex)];
            set => this[nameof(GroupingSelectedIndex)] = value;
        }
    }
}
