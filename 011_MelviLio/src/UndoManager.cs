/*
 * Keeps the undo and redo history, usually through the shared Instance that the undoable
 * collection and property setters record into. Add appends an operation to Undos, or to the
 * innermost open composite. It ignores calls while the manager is inactive or while an entry is
 * being replayed, so replayed changes are not recorded again. Undo moves the newest entry from the
 * end of Undos to the front of Redos, and Redo moves it back. PushComposite and PopComposite are
 * called in pairs to turn a group of changes into one entry.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using GalaSoft.MvvmLight;

namespace ModelMaker
{
    public sealed class UpdateFlags
    {
        /// <summary>
        /// Global switch that Undo turns on while an operation runs and then restores to its
        /// earlier value.
        /// </summary>
        public static bool PauseUpdates { get; set; }
    }

    public class UndoManager : ObservableObject
    {
        static UndoManager instance;
        public static UndoManager Instance {
            // Created on first use with a capacity of 50. The setter can replace it, and later
            // records made through Instance then go to the new manager.
            get => instance ?? (instance = new UndoManager (50));
            set => instance = value;
        }

        public IList<IUndoable> Undos { get; protected set; }
        public IList<IUndoable> Redos { get; protected set; }
        public int Capacity { get; private set; }
        public int Count => Undos.Count + Redos.Count;
        public bool HasUndos => Undos.Count > 0;
        public bool HasRedos => Redos.Count > 0;

        bool isActive;
        public bool IsActive {
            get => isActive;
            set => Set (nameof (IsActive), ref isActive, value);
        }

        /// <summary>
        /// Holds saved IsActive values, so a block can switch recording off and PopActiveState
        /// restores the previous setting. Popping an empty stack does nothing.
        /// </summary>
        public Stack<bool> ActiveStateStack { get; private set; }

        Stack<CompositeUndoable> InternalCompositeStack;
        public IReadOnlyCollection<CompositeUndoable> CompositeStack { get; }

        public bool IsComposite => CompositeStack.Count > 0;

        bool ignoreComposites;
        public bool IgnoreComposites {
            get => ignoreComposites;
            set => Set (nameof (IgnoreComposites), ref ignoreComposites, value);
        }

        bool stackTracesEnabled;
        public bool StackTracesEnabled {
            get => stackTracesEnabled;
            set => Set (nameof (StackTracesEnabled), ref stackTracesEnabled, value);
        }

        /// <summary>
        /// True while an entry's Undo or Redo runs, so Add drops anything recorded during the
        /// replay.
        /// </summary>
        bool InUndoRedoState { get; set; }

        public UndoManager (int capacity = 50)
        {
            Capacity = capacity;
            Undos = new ObservableCollection<IUndoable> ();
            Redos = new ObservableCollection<IUndoable> ();

            CompositeStack = InternalCompositeStack = new Stack<CompositeUndoable> ();
            ActiveStateStack = new Stack<bool> ();

            IsActive = true;
        }

        public void Add (IUndoable op)
        {
            if (InUndoRedoState)
                return;

            if (!IsActive)
                return;

            if (IsComposite && !IgnoreComposites) {
                InternalCompositeStack.Peek ().Children.Add (op);
                return;
            }

            // Trimming happens before the new entry is added. With a capacity of 50 the list
            // reaches 51 entries, and each later add first removes the oldest.
            if (Undos.Count > Capacity) // remove oldest undo (if capacity reached)
                Undos.RemoveAt (0);

            // A new change makes the undone branch unreachable, so all redo entries are discarded.
            if (HasRedos) // Clear redo stack after new userOps entry
                Redos.Clear ();

            Undos.Add (op);
        }

        public void Undo ()
        {
            if (!HasUndos)
                return;

            int index = Undos.Count - 1;
            var op = Undos[index];
            Undos.RemoveAt (index);

            // Saves the caller's setting so an outer pause survives. The finally block restores it
            // even if the operation throws.
            var cached = UpdateFlags.PauseUpdates;

            try {
                UpdateFlags.PauseUpdates = true;
                InUndoRedoState = true;

                op?.Undo ();
            }
            finally {
                InUndoRedoState = false;
                UpdateFlags.PauseUpdates = cached;
            }

            // Both branches put the entry at the front, so Redos holds the most recently undone
            // operation at index 0, which Redo takes first.
            if (Redos.Count > 0)
                Redos.Insert (0, op);
            else
                Redos.Add (op);
        }

        public void Redo ()
        {
            if (!HasRedos)
                return;

            int index = 0;
            var op = Redos[index];
            Redos.RemoveAt (index);

            try {
                InUndoRedoState = true;

                op?.Redo ();
            }
            finally {
                InUndoRedoState = false;
            }

            Undos.Add (op);
        }

        public void Clear ()
        {
            Undos.Clear ();
            Redos.Clear ();
        }

        public void UndoAll ()
        {
            while (HasUndos) {
                Undo ();
            }
        }

        public void RedoAll ()
        {
            while (HasRedos) {
                Redo ();
            }
        }

        public void PushActiveState (bool? isActive = default (bool?))
        {
            ActiveStateStack.Push (IsActive);

            if (isActive.HasValue) {
                IsActive = isActive.Value;
            }
        }

        public void PopActiveState ()
        {
            if (ActiveStateStack.Count > 0) {
                IsActive = ActiveStateStack.Pop ();
            }
        }

        public void PushComposite (string info = "")
        {
            if (IgnoreComposites)
                return;

            var undo = new CompositeUndoable ();

            if (!string.IsNullOrWhiteSpace (info))
                undo.Info = info;

            InternalCompositeStack.Push (undo);
            RaisePropertyChanged (nameof (IsComposite));
        }

        public void PopComposite (bool discard = false)
        {
            if (IsComposite) {
                var undo = InternalCompositeStack.Pop ();
                RaisePropertyChanged (nameof (IsComposite));

                if (discard)
                    return;

                // Add routes a nested composite into its parent's Children while the parent is
                // still open. An empty composite is dropped, and discard drops the group even when
                // it holds changes.
                if (!IgnoreComposites && undo.Children.Count > 0)
                    Add (undo);
            }
        }
    }
}
