/*
 * Exposes an equation node view model's model, its name-editing flag and its dimensions view model
 * without naming its concrete type.
 */
using FenbeRo;
using UINext.ViewModels;

namespace UINext.Services.VmServiceProvider
{
    public interface IEquationNodeVmServiceProvider
    {
        IEquationNode GetModel();

        void KanBan_SetNameOrEquationEditMode(bool nameEditEnabled);

        bool EditingName { get;set; }

        EquationNodeDimensionsViewModel Dimensions { get; set; }
    }
}
