/*
 * ICommand that forwards Execute and CanExecute to delegates given at construction; with no
 * predicate, the command can always execute. CanExecuteChanged is routed to
 * CommandManager.RequerySuggested, so the command is re-queried whenever WPF suggests it or code
 * calls CommandManager.InvalidateRequerySuggested.
 */
using System;
using System.Diagnostics;
using System.Windows.Input;

namespace RallaVik.DMF.PushFavorites.Management
{
    public class RelayCommand : ICommand
    {
        #region Fields 

        private readonly Action<object> _Execute;
        private readonly Predicate<object> _CanExecute;

        #endregion  // Fields 

        #region Constructors 
        public RelayCommand(Action<object> execute)
            : this(execute, null)
        {
        }

        public RelayCommand(Action<object> execute, Predicate<object> canExecute)
        {
            // A null execute delegate is rejected here rather than failing later in Execute.
            if (execute == null)
                throw new ArgumentNullException("execute");

            _Execute = execute;
            _CanExecute = canExecute;
        }

        #endregion  // Constructors 

        #region ICommand Members 

        [DebuggerStepThrough]
        public bool CanExecute(object parameter)
        {
            return _CanExecute == null ? true : _CanExecute(parameter);
        }

        public event EventHandler CanExecuteChanged
        {
            add { CommandManager.RequerySuggested += value; }
            remove { CommandManager.RequerySuggested -= value; }
        }

        public void Execute(object parameter)
        {
            _Execute(parameter);
        }
        #endregion  // ICommand Members 
    }
}
