// Stand-in for System.Windows.Input.CommandBinding(Collection), ExecutedRoutedEventArgs / Handler and
// CanExecuteRoutedEventHandler (PresentationCore, absent in Mono): what a host binds a plug-in command's handlers with
// (018's TreeView / FileList) and the arguments RoutedCommand hands them, see the .csproj.
using System.Collections;
using System.Collections.Generic;

namespace System.Windows.Input
{
    public delegate void ExecutedRoutedEventHandler(object sender, ExecutedRoutedEventArgs e);

    public delegate void CanExecuteRoutedEventHandler(object sender, CanExecuteRoutedEventArgs e);

    public sealed class ExecutedRoutedEventArgs : RoutedEventArgs
    {
        internal ExecutedRoutedEventArgs(ICommand command, object parameter)
        {
            Command = command;
            Parameter = parameter;
        }

        public ICommand Command { get; }

        public object Parameter { get; }
    }

    public class CommandBinding
    {
        public CommandBinding()
        {
        }

        public CommandBinding(ICommand command)
            : this(command, null, null)
        {
        }

        public CommandBinding(ICommand command, ExecutedRoutedEventHandler executed)
            : this(command, executed, null)
        {
        }

        public CommandBinding(ICommand command, ExecutedRoutedEventHandler executed, CanExecuteRoutedEventHandler canExecute)
        {
            Command = command ?? throw new ArgumentNullException(nameof(command));
            Executed += executed;
            CanExecute += canExecute;
        }

        public ICommand Command { get; set; }

        public event ExecutedRoutedEventHandler Executed;

        public event CanExecuteRoutedEventHandler CanExecute;

        /// <summary>Without a CanExecute handler a binding that executes can execute.</summary>
        internal void OnCanExecute(object sender, CanExecuteRoutedEventArgs e)
        {
            if (CanExecute != null)
                CanExecute(sender, e);
            else
                e.CanExecute = Executed != null;
        }

        internal void OnExecuted(object sender, ExecutedRoutedEventArgs e) => Executed?.Invoke(sender, e);
    }

    public sealed class CommandBindingCollection : IEnumerable
    {
        private readonly List<CommandBinding> _bindings = new List<CommandBinding>();

        public int Add(CommandBinding commandBinding)
        {
            _bindings.Add(commandBinding ?? throw new ArgumentNullException(nameof(commandBinding)));
            return _bindings.Count - 1;
        }

        public IEnumerator GetEnumerator() => _bindings.GetEnumerator();
    }
}
