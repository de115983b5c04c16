/*
 * Exposes an undo manager's undo and redo lists for display, with commands to undo, redo or clear.
 * Undoables joins both lists in one CompositeCollection, with undos first and redos after. The
 * commands call UndoManager.Instance and not the Model passed to the constructor.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.CommandWpf;
using ModelMaker;
using FenbeRo;
using System.Collections.Generic;
using System.Windows.Data;

namespace UINext.ViewModels
{
    public class UndoHistoryViewModel : ViewModelBase
    {
        public UndoManager Model { get; private set; }

        public int Capacity => Model.Capacity;
        public IList<IUndoable> Undos => Model.Undos;
        public IList<IUndoable> Redos => Model.Redos;

        public CompositeCollection Undoables { get; private set; }

        public RelayCommand UndoCommand { get; set; }
        public RelayCommand RedoCommand { get; set; }
        public RelayCommand ClearCommand { get; set; }

        public UndoHistoryViewModel(UndoManager model)
        {
            Model = model;

            Undoables = new CompositeCollection
            {
                new CollectionContainer { Collection = Model.Undos },
                new CollectionContainer { Collection = Model.Redos },
            };

            UndoCommand = new RelayCommand(Undo);
            RedoCommand = new RelayCommand(Redo);
            ClearCommand = new RelayCommand(Clear);
        }

        private void Undo()
        {
            // The action is logged before the undo runs; an exception thrown by the undo is sent
            // to telemetry instead of reaching the caller.
            Telemetry.LogUserAction("Pressed Undo");
            try
            {
                UndoManager.Instance.Undo();
            }
            catch (System.Exception ex)
            {
                Telemetry.SubmitException(ex);
            }
        }

        private void Redo()
        {
            Telemetry.LogUserAction("Pressed Redo");
            UndoManager.Instance.Redo();
        }

        private void Clear()
        {
            UndoManager.Instance.Clear();
        }
    }
}
