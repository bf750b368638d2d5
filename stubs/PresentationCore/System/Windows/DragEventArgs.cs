// Stand-in for System.Windows.DragEventArgs and IDataObject (PresentationCore, absent in Mono): the type
// of a drop's arguments that the Outlook core (017) keeps in a field, see the .csproj; no behaviour.
namespace System.Windows
{
    public sealed class DragEventArgs : RoutedEventArgs
    {
        private DragEventArgs()
        {
        }

        public IDataObject Data { get; }
    }

    public interface IDataObject
    {
        object GetData(string format);
    }
}
