using System;
using FenbeRo;
using UINext.Collections;
using UINext.ViewModels;

namespace UINext.Services.VmServiceProvider
{
    /// <summary>
    /// Methods exposed to other viewmodels without having to know about
    /// the group node viewmodel.
    /// </summary>
    public interface IGroupNodeVmServiceProvider
    {
        bool IsTopLevelNode { get; }

        /// <summary>
        /// Raised when EditingName toggles, so listeners can leave or enter name editing.
        /// </summary>
        event EventHandler NameEditChanged;

        IGroupNode Model { get; set; }

        bool EditingName { get; set; }

        /// <summary>
        /// Removes placeholder slots left among the group's children.
        /// </summary>
        void ClearEmptySpaces();

        INode GetGroupNode();

        string GetGroupName();

        ViewModelCollection<NodeViewModel, INode> Children { get; }

        /// <summary>
        /// Passing false switches the group to equation edit mode instead of name edit.
        /// </summary>
        void Set_NameOrEquationEditMode(bool nameEditEnabled);
    }
}
