/*
 * Exposes KanBan click handling by caret offset and autocomplete mode, the click-to-insert-name
 * state, and lookups for the main window provider and for a model's view model.
 */
using GalaSoft.MvvmLight;
using ICSharpCode.AvalonEdit.CodeCompletion;
using FenbeRo;
using UINext.ViewModels;
using UINext.Views;

namespace UINext.Services.VmServiceProvider
{
    public interface IKanBanVmServiceProvider
    {
        bool HandleClickOnKanBan(int caretOffset, EAutoCompleteMode mode);

        bool InClickToInsertNameMode { get; set; }

        int WhereToPutName { get; set; }

        IMainWindowVmServiceProvider GetIMainWindowVmServiceProvider();

        ViewModelBase TryFindViewModel(object model);
    }
}
