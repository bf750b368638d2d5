// Stand-in for System.Windows.Input.CanExecuteRoutedEventArgs (PresentationCore, absent in Mono): the argument type of an
// Outlook add-in method (024) that MEF reflects over at the add-in's start, see the .csproj; no behaviour.
namespace System.Windows.Input
{
    public sealed class CanExecuteRoutedEventArgs : RoutedEventArgs
    {
        private CanExecuteRoutedEventArgs()
        {
        }
    }
}
