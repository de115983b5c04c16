namespace UINext.Services.VmServiceProvider
{
    /// <summary>
    /// Methods exposed to other viewmodel of MenuItems without having to know about
    /// their own viewmodels.
    /// </summary>
    public interface IMenuItemVmServiceProvider
    {
        /// <summary>
        /// Text shown on the menu item.
        /// </summary>
        string Header { get; set; }
    }
}
