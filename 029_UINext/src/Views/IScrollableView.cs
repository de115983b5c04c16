namespace UINext.Views
{
    /// <summary>
    /// A view that can scroll the control of one of its view models into sight.
    /// </summary>
    public interface IScrollableView
    {
        /// <summary>
        /// False when no control has been made for the view model yet.
        /// </summary>
        bool ScrollIntoView(object viewModel);
    }
}
