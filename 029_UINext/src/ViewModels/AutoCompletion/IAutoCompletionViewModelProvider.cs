/*
 * Gives callers read-only access to an AutoCompletionViewModel.
 */
namespace UINext.ViewModels.AutoCompletion
{
    public interface IAutoCompletionViewModelProvider
    {
        AutoCompletionViewModel AutoCompletion { get; }
    }
}
