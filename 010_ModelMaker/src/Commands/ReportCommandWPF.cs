using System;
using UINext.ViewModels;

namespace ModelMaker.Commands;

/// <summary>
/// This command is for functions on the report card.
/// - They can be fired in functions from RunInformationPanel (REVIEW and IMPORT)
///   or from a control that is used in both places (like reportsItemcontrol)
/// - it checks if the report pane is active
/// </summary>
public abstract class ReportCommandWPF : CommandWPF
{
    public ReportCommandWPF(MainWindowViewModel mainVM)
    {
        // Held weakly so that a cached command instance does not keep the main view model alive.
        _mainVM = new WeakReference<MainWindowViewModel>(mainVM);
    }

    /// <summary>
    /// Having a weakreference (pointing at the mainVM) is very annoying but it's necesssary because we keep a static reference to the
    /// largecontrolitemsource and it keeps a permanent reference to a specific instance of this ReportCommandWPF. So, it must be a WeakReference
    /// so we can collectgarbage properly, when the model changes.
    /// </summary>
    readonly WeakReference<MainWindowViewModel> _mainVM;

    /// <summary>
    /// This isn't just for "ReportPanesContainHierarchy - it is also for DISPLAY (e.g. if units are shown) and summaries, which are all in reportstack1
    /// (and not on the result panel because that is giant (in the middle of the screen).
    /// </summary>
    protected bool ReportPaneActive => mainVM?.ReportsControlViewModel.ReportIsActive ?? true;

    /// <summary>
    /// Returns null once the view model has been collected, and ReportPaneActive then treats the
    /// pane as active.
    /// </summary>
    protected MainWindowViewModel mainVM
    {
        get
        {
            if(_mainVM?.TryGetTarget(out var tResult) ?? false)
                return tResult;
            else
                return null;
        }
    }

    public override bool CanExecute(object parameter)
    {
        return ReportPaneActive;
    }
}
