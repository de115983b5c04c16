/*
 * Wraps a recorded change as a pair of delegates run by Undo and Redo. The base class calls
 * parameterless actions. The generic subclass keeps the state before and after the change and
 * passes it to typed actions, with both classes casting their stored delegates back when invoked.
 */
using System;
using System.Diagnostics;
using GalaSoft.MvvmLight;

namespace ModelMaker
{
    public class Undoable : IUndoable
    {
        /// <summary>
        /// Typed as object so the base and generic classes can keep different delegate types in the
        /// same fields.
        /// </summary>
        protected object UndoAction;
        protected object RedoAction;

        #region IUndoable Members

        public string Info { get; protected set; }
        public bool IsDebugging { get; set; }

        #endregion

        protected Undoable ()
        {
        }

        public Undoable (string info, Action undoAction, Action redoAction) : this ()
        {
            Info = info ?? ToString ();
            UndoAction = undoAction ?? throw new ArgumentNullException (nameof (undoAction));
            RedoAction = redoAction ?? throw new ArgumentNullException (nameof (redoAction));
        }

        public virtual void Undo ()
        {
            ((Action)UndoAction).Invoke ();
        }

        public virtual void Redo ()
        {
            ((Action)RedoAction).Invoke ();
        }


        public override string ToString ()
        {
            return $"{Info} ( No State )";
        }
    }

    public class Undoable<TState> : Undoable, IUndoable<TState>
    {
        #region IUndoable<TState> Members

        public TState OldState { get; protected set; }
        public TState NewState { get; protected set; }

        #endregion

        public Undoable (string info, Action<TState> undoAction, Action<TState> redoAction, TState oldState, TState newState)
        {
            // Falls back to the runtime type name, for example Undoable`1, when no info is given.
            Info = info ?? GetType ().Name;
            UndoAction = undoAction ?? throw new ArgumentNullException (nameof (undoAction));
            RedoAction = redoAction ?? throw new ArgumentNullException (nameof (redoAction));
            OldState = oldState;
            NewState = newState;
        }

        [DebuggerStepThrough]
        public override void Undo ()
        {
            Undo (OldState);
        }

        [DebuggerStepThrough]
        public override void Redo ()
        {
            Redo (NewState);
        }

        [DebuggerStepThrough]
        public virtual void Undo (TState oldState)
        {
            ((Action<TState>)UndoAction).Invoke (OldState);
        }

        [DebuggerStepThrough]
        public virtual void Redo (TState newState)
        {
            ((Action<TState>)RedoAction).Invoke (NewState);
        }

        public override string ToString ()
        {
            return $"'{Info}' - OldState: {OldState}, NewState: {NewState}";
        }
    }
}
