/*
 * Abstract base for move commands: subclasses decide whether and how a move runs, and each
 * instance creates and owns its own MoveServiceProvider.
 */
using System;
using System.Windows.Input;

namespace UINext.ViewModels
{
    public abstract class MoveCommandBase : ICommand
    {
        public abstract bool CanExecute(object parameter);

        public abstract void Execute(object parameter);

        public event EventHandler CanExecuteChanged;

        public readonly MoveServiceProvider ServiceProvider = new MoveServiceProvider();

        protected MoveCommandBase()
        {
        }
    }
}
