/*
 * Wraps a parameterless action as an ICommand. Execute ignores its parameter and calls the action.
 * Because CanExecute is always true, the event accessors keep no handlers and never raise the
 * event.
 */
using System;
using System.Windows.Input;

namespace OblaDor.Commands
{
    /// <summary>
    /// A command that runs the given action. It can always execute.
    /// </summary>
    public class RelayCommand : ICommand
    {
        private readonly Action _execute;

        public RelayCommand(Action execute)
        {
            // A null action is rejected here, so Execute can call it without checking.
            if (execute == null)
                throw new ArgumentNullException("execute");
            _execute = execute;
        }

        public event EventHandler CanExecuteChanged { add { } remove { } }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            _execute();
        }
    }
}
