/*
 * Declares a lookup from a model object to its view model, and enums for search targets, reference
 * direction and view mode.
 */
using GalaSoft.MvvmLight;
using FenbeRo;
using UINext.Collections;

namespace UINext.ViewModels
{
    public interface IViewModelFinder
    {
        ViewModelBase TryFindViewModel(object model);
    }

    public enum LookInEnum
    {
        /// <summary>
        /// Unknown is zero, so a default-initialised LookInEnum reads as Unknown.
        /// </summary>
        Unknown = 0,
        Names = 1,
        Formulas = 2,
        Units = 3,
    }

    public enum ReferenceType 
    {
        Precedent=0,
        Dependent=1
    }

    public enum ViewMode
    {
        None = 0,
        Kanban = 1,
        Focus = 2,
        FocusUltimatePrecedents = 3,
    }
}
