/*
 * Adds undo recording to an observable collection by overriding its insert, remove, move, replace
 * and clear hooks. Each hook makes the change through the base class, then adds an Undoable to
 * UndoManager.Instance that holds the index and item needed to reverse it. The private Undo and
 * Redo helpers replay changes through the same hooks with recordingUndoables switched off, so a
 * replay records no new entry. Their finally blocks turn recording back on even if the change
 * throws.
 */
using GalaSoft.MvvmLight;
using System.Collections.ObjectModel;
using System.Collections.Generic;
using System.Linq;

namespace ModelMaker
{
    /// <summary>
    /// Snapshot of one collection change: the affected item and its positions. Each operation fills
    /// only the fields it needs.
    /// </summary>
    internal class CollectionItemState<T>
    {
        internal T Item { get; set; }
        internal int OldIndex { get; set; }
        internal int NewIndex { get; set; }

        public override string ToString()
        {
            return $"Item: {Item}, OldIndex: {OldIndex} NewIndex: {NewIndex}";
        }
    }


    public class UndoableCollection<T> : ObservableCollection<T>
    {
        /// <summary>
        /// Turned off only for the length of a replay. While it is false, the overridden hooks
        /// change the collection without recording.
        /// </summary>
        bool recordingUndoables = true;

        public UndoableCollection ()
        {
        }

        public UndoableCollection (IEnumerable<T> items) : base (items)
        {
        }

        /// <summary>
        /// Appends when the index is at or past the end, so index 5 in a two-item list puts the
        /// item at index 2. Otherwise it inserts at the index.
        /// </summary>
        protected void AddOrInsert (int index, T item)
        {
            if (index >= Count) {
                Add (item);
            }
            else {
                Insert (index, item);
            }
        }

        protected override void ClearItems ()
        {
            // The items are copied before the base call empties the list. The copy is the old
            // state that undo adds back one by one.
            T[] oldValues = null;

            if (recordingUndoables) {
                oldValues = this.ToArray ();
            }

            base.ClearItems ();

            if (recordingUndoables) {
                // The new state is null because redo simply clears again.
                Undoable<IEnumerable<T>> undoItemsClear = new Undoable<IEnumerable<T>> (
                    nameof (ClearItems), 
                    (oldState) => {
                          UndoClearItems (oldState);
                    }, 
                    (newState) => {
                        RedoClearItems ();
                    }, 
                    oldValues, 
                    null);
                UndoManager.Instance.Add (undoItemsClear);
            }
        }

        private void UndoClearItems (IEnumerable<T> items)
        {
            try {
                recordingUndoables = false;

                foreach (var item in items) {
                    // Add goes through InsertItem, which records nothing because the flag is off.
                    Add (item);
                }
            }
            finally {
                recordingUndoables = true;
            }
        }

        private void RedoClearItems ()
        {
            try {
                recordingUndoables = false;
                // Re-enters this override with recording off, so only the base clear runs.
                ClearItems ();
            }
            finally {
                recordingUndoables = true;
            }
        }

        /// <summary>
        /// Moves an item and records an undoable for the move.
        /// </summary>
        /// <param name="oldIndex">The index from which the item was moved.</param>
        /// <param name="newIndex">The index to which the item was moved.</param>
        protected override void MoveItem (int oldIndex, int newIndex)
        {
            CollectionItemState<T> oldState = null;

            if (recordingUndoables) {
                // One object serves as both old and new state, because both directions need only
                // the two indices.
                oldState = new CollectionItemState<T> { OldIndex = oldIndex, NewIndex = newIndex };
            }

            base.MoveItem (oldIndex, newIndex);

            if (recordingUndoables) {
                // Undo passes the indices as recorded and UndoMoveItem swaps them. Redo passes
                // them swapped and RedoMoveItem swaps them back. For a move from 1 to 3, undo
                // moves index 3 to 1 and redo moves 1 to 3 again.
                Undoable<CollectionItemState<T>> undoItemMove = new Undoable<CollectionItemState<T>> (
                    nameof (MoveItem), 
                    (oldState2) => {
                          UndoMoveItem (oldState2.OldIndex, oldState2.NewIndex);
                    }, 
                    (newState) => {
                        RedoMoveItem (newState.NewIndex, newState.OldIndex);
                    }, 
                    oldState, 
                    oldState);
                UndoManager.Instance.Add (undoItemMove);
            }
        }

        private void UndoMoveItem (int oldIndex, int newIndex)
        {
            try {
                recordingUndoables = false;
                MoveItem (newIndex, oldIndex);
            }
            finally {
                recordingUndoables = true;
            }
        }

        private void RedoMoveItem (int oldIndex, int newIndex)
        {
            try {
                recordingUndoables = false;
                MoveItem (newIndex, oldIndex);
            }
            finally {
                recordingUndoables = true;
            }
        }

        /// <summary>
        /// Inserts an item and records an undoable for the insertion.
        /// </summary>
        /// <param name="index">The index at which to insert the item.</param>
        /// <param name="item">The item to insert.</param>
        protected override void InsertItem (int index, T item)
        {
            CollectionItemState<T> oldState = null;

            if (recordingUndoables) {
                // Only the item and its index are kept. Undo removes at that index, and redo puts
                // the item back there.
                oldState = new CollectionItemState<T> { Item = item, NewIndex = index };
            }

            base.InsertItem (index, item);

            if (recordingUndoables) {
                Undoable<CollectionItemState<T>> undoItemInsert = new Undoable<CollectionItemState<T>> (
                    nameof (InsertItem), 
                    (oldState2) => {
                          UndoInsertItem (oldState2.NewIndex);
                    }, 
                    (newState) => {
                        RedoInsertItem (newState.NewIndex, newState.Item);
                    }, 
                    oldState, 
                    oldState);
                UndoManager.Instance.Add (undoItemInsert);
            }
        }

        private void UndoInsertItem (int index)
        {
            try {
                recordingUndoables = false;
                // Calls the override directly, so it runs with recording off like the other
                // replays.
                RemoveItem (index);
            }
            finally {
                recordingUndoables = true;
            }
        }

        private void RedoInsertItem (int index, T item)
        {
            try {
                recordingUndoables = false;
                AddOrInsert (index, item);
            }
            finally {
                recordingUndoables = true;
            }
        }

        /// <summary>
        /// Removes an item and records an undoable for the removal.
        /// </summary>
        /// <param name="index">The index from which to remove the item.</param>
        protected override void RemoveItem (int index)
        {
            CollectionItemState<T> oldState = null;

            if (recordingUndoables) {
                // The item is read before the base call removes it, since undo must put it back at
                // the same index.
                oldState = new CollectionItemState<T> { Item = this[index], OldIndex = index };
            }

            base.RemoveItem (index);

            if (recordingUndoables) {
                Undoable<CollectionItemState<T>> undoItemRemoval = new Undoable<CollectionItemState<T>> (
                    nameof (RemoveItem), 
                    (oldState2) => {
                          UndoRemoveItem (oldState2.OldIndex, oldState2.Item);
                    }, 
                    (newState) => {
                        RedoRemoveItem (newState.OldIndex);
                    }, 
                    oldState, 
                    oldState);
                UndoManager.Instance.Add (undoItemRemoval);
            }
        }

        private void UndoRemoveItem (int index, T item)
        {
            try {
                recordingUndoables = false;
                AddOrInsert (index, item);
            }
            finally {
                recordingUndoables = true;
            }
        }

        private void RedoRemoveItem (int index)
        {
            try {
                recordingUndoables = false;
                // RemoveAt reaches the RemoveItem override, which skips recording while the flag
                // is off.
                this.RemoveAt (index);
            }
            finally {
                recordingUndoables = true;
            }
        }

        /// <summary>
        /// Replaces an item and records an undoable for the replacement.
        /// </summary>
        /// <param name="index">The index at which to set the item.</param>
        /// <param name="item">The item to set.</param>
        protected override void SetItem (int index, T item)
        {
            CollectionItemState<T> oldState = null;
            CollectionItemState<T> newState = null;

            if (recordingUndoables) {
                // The item being replaced is captured first. After the base call, this[index]
                // holds the new item, which becomes the redo state.
                oldState = new CollectionItemState<T> { Item = this[index], OldIndex = index };
            }

            base.SetItem (index, item);

            if (recordingUndoables) {
                newState = new CollectionItemState<T> { Item = this[index], NewIndex = index };

                // Unlike the other hooks, old and new states differ here. Undo writes back the
                // replaced item and redo writes the new one, both at the same index.
                Undoable<CollectionItemState<T>> undoItemSet = new Undoable<CollectionItemState<T>> (
                    nameof (SetItem), 
                    (oldState2) => {
                          UndoSetItem (oldState2.OldIndex, oldState2.Item);
                    }, 
                    (newState2) => {
                        RedoSetItem (newState2.NewIndex, newState2.Item);
                    }, 
                    oldState, 
                    newState);
                UndoManager.Instance.Add (undoItemSet);
            }
        }

        private void UndoSetItem (int index, T item)
        {
            try {
                recordingUndoables = false;
                // Re-enters SetItem with recording off, so only the base replacement runs.
                SetItem (index, item);
            }
            finally {
                recordingUndoables = true;
            }
        }

        private void RedoSetItem (int index, T item)
        {
            try {
                recordingUndoables = false;
                SetItem (index, item);
            }
            finally {
                recordingUndoables = true;
            }
        }
    }
}
