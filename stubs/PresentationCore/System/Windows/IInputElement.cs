// Stand-in for System.Windows.IInputElement (PresentationCore, absent in Mono): the target type of RoutedCommand, see the
// .csproj; UIElement is the one kind of target here.
namespace System.Windows
{
    public interface IInputElement
    {
        void RaiseEvent(RoutedEventArgs e);
    }
}
