/*
 * Contract for recorded changes. The generic form also exposes the state captured before and after
 * the change.
 */
namespace ModelMaker
{
    public interface IUndoable
    {
        string Info { get; }
        bool IsDebugging { get; set; }

        void Undo ();
        void Redo ();
    }

    public interface IUndoable<TState> : IUndoable
    {
        TState OldState { get; }
        TState NewState { get; }

        void Undo (TState oldState);
        void Redo (TState newState);
    }
}
