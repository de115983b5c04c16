/*
 * Gives view models built on ViewModelBase the same undo-recording Set as UndoableObject, and
 * forwards each PropertyChanged event to the OnPropertyChanged hook.
 */
using System;
using GalaSoft.MvvmLight;

namespace ModelMaker
{
    public class UndoableViewModel : ViewModelBase
    {
        protected UndoableViewModel ()
        {
            PropertyChanged += (s, a) => OnPropertyChanged (a.PropertyName);
        }

        protected virtual void OnPropertyChanged (string propertyName)
        {
        }

        public bool Set<T> (string name, ref T field, T value, Action<T> undoAction, Action<T> redoAction = null, string undoableName = null)
        {
            T oldState = field;
            T newState = value;
            // The false argument turns off broadcasting the change through the messenger. The call
            // returns true only when the value actually changed.
            bool doUndo = Set (name, ref field, value, false);

            if (doUndo) {
                undoableName = undoableName ?? name;

                undoAction = undoAction ?? throw new ArgumentNullException (nameof (undoAction), "At least one Action for setting state is required.");

                var undo = new Action<T> (previousState => {
                    undoAction (previousState);
                    RaisePropertyChanged (name);
                });

                // With no redo action, the undo wrapper is reused and Undoable hands it NewState
                // on redo, so one action restores either value.
                var redo = redoAction != null ? new Action<T> (nextState => {
                    redoAction (nextState);
                    RaisePropertyChanged (name);
                }) : undo;

                var undoable = new Undoable<T> (undoableName, undo, redo, oldState, newState);
                UndoManager.Instance.Add (undoable);
            }

            return doUndo;
        }
    }
}
