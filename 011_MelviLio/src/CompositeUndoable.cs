/*
 * Groups several undoables into one entry that is undone and redone as a unit. UndoManager fills
 * its Children while a composite is open.
 */
using System.Collections.Generic;

namespace ModelMaker
{
    public class CompositeUndoable : IUndoable
    {
        #region IUndoable Members

        public string Info { get; set; }
        public bool IsDebugging { get; set; }

        public IList<IUndoable> Children { get; protected set; }

        #endregion

        public CompositeUndoable ()
        {
            Info = "CompositeUndoable";

            Children = new List<IUndoable> ();
        }

        public void Undo ()
        {
            if (Children.Count == 0)
                return;

            // Children are undone newest first, so each change is reverted before the ones
            // recorded earlier. Redo replays them in recorded order.
            for (int index = Children.Count - 1; index >= 0; index--) {
                Children[index]?.Undo ();
            }
        }

        public void Redo ()
        {
            foreach (var child in Children) {
                child?.Redo ();
            }
        }
    }
}
