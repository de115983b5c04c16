/*
 * Base for observable objects whose setters record an undo entry with UndoManager.Instance
 * whenever a value changes. Every PropertyChanged event is forwarded to the OnPropertyChanged
 * hook.
 */
using System;
using System.Collections.Specialized;
using GalaSoft.MvvmLight;

namespace ModelMaker
{
    public class UndoableObject : ObservableObject
    {
        protected UndoableObject ()
        {
            PropertyChanged += (s, a) => OnPropertyChanged (a.PropertyName);
        }

        protected virtual void OnPropertyChanged (string propertyName)
        {
        }

        protected virtual void OnCollectionChanged (object sender, NotifyCollectionChangedEventArgs args)
        {

        }

        public bool Set<T> (string name, ref T field, T value, Action<T> undoAction, Action<T> redoAction = null, string undoableInfo = null)
        {
            T oldState = field;
            T newState = value;
            // The base Set writes the field and raises PropertyChanged only when the value
            // differs. An unchanged value records nothing and returns false.
            bool doUndo = Set (name, ref field, value);

            if (doUndo) {
                undoableInfo = undoableInfo ?? name;

                undoAction = undoAction ?? throw new ArgumentNullException (nameof (undoAction), "At least one Action for setting state is required.");

                var undo = new Action<T> (previousState => {
                    undoAction (previousState);
                    RaisePropertyChanged (name);
                });

                // Without a redo action, the undo wrapper serves both ways. Undoable passes it
                // OldState on undo and NewState on redo, so one setter action restores either
                // value.
                var redo = redoAction != null ? new Action<T> (nextState => {
                    redoAction (nextState);
                    RaisePropertyChanged (name);
                }) : undo;

                var undoable = new Undoable<T> (undoableInfo, undo, redo, oldState, newState);
                UndoManager.Instance.Add (undoable);
            }

            return doUndo;
        }
    }
}
