// Stand-in for System.Windows.Input.CanExecuteRoutedEventArgs (PresentationCore, absent in Mono): the argument type of an
// Outlook add-in method (024) that MEF reflects over at the add-in's start, and what RoutedCommand asks a command binding
// with (the plug-ins' commands set CanExecute), see the .csproj.
namespace System.Windows.Input
{
    public sealed class CanExecuteRoutedEventArgs : RoutedEventArgs
    {
        internal CanExecuteRoutedEventArgs(ICommand command, object parameter)
        {
            Command = command;
            Parameter = parameter;
        }

        public ICommand Command { get; }

        public object Parameter { get; }

        public bool CanExecute { get; set; }
    }
}
