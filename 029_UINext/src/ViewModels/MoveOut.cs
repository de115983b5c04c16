/*
 * Moves a group node out of its containing group and up into the top-level node list, bracketing
 * the removal and the insertion in one undo composite.
 */
using System;
using System.Linq;
using System.Windows.Controls;
using ModelMaker;
using FenbeRo;

namespace UINext.ViewModels
{
    internal class MoveOut : MoveCommandBase
    {
        private readonly IGroupNode itemToMoveOut;

        internal MoveOut(IGroupNode itemToMoveOut)
        {
            this.itemToMoveOut = itemToMoveOut;
        }

        public override bool CanExecute(object parameter)
        {
            // A top-level node has nowhere to move out to, and without a Parent there is no
            // top-level list to insert into.
            return (!itemToMoveOut.IsTopLevelNode && itemToMoveOut.Parent != null);
        }

        public override void Execute(object parameter)
        {
            // The check is repeated because Execute can be called without CanExecute first; the
            // command parameter is ignored in both.
            if (CanExecute(null))
            {
                // The removal and insertion sit inside one composite named MoveNodes, and the pop
                // is in finally so the composite closes even if either step throws.
                UndoManager.Instance.PushComposite("MoveNodes");
                try {
                    var grandParentList = itemToMoveOut.Parent.TopLevelNodes;

                    var numberOfBuiltInGroups = itemToMoveOut.Parent.NumberOfBuiltInGroups;

                    var parent = itemToMoveOut.Group;
                    parent.RemoveChild(itemToMoveOut);
                    // The node lands just after the built-in groups. With 3 built-ins and 5
                    // top-level nodes it is inserted at index 3; with 3 or fewer nodes in the list
                    // it is appended.
                    if (grandParentList.Count <= numberOfBuiltInGroups)
                    {
                        grandParentList.Add(itemToMoveOut);
                    }
                    else
                    {
                        grandParentList.Insert(numberOfBuiltInGroups, itemToMoveOut);
                    }
                } finally {
                  UndoManager.Instance.PopComposite(false);
                }
            }
        }
    }
}
