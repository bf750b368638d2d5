// Stand-in for System.Windows.RoutedEvent, RoutedEventArgs, RoutedEventHandler, RoutingStrategy and EventManager
// (PresentationCore, absent in Mono): the routed events 018 registers in static fields (e.g. InformationPanelEvents) and
// the arguments its view-models raise them with (TreeItemVM.UpdateInfoPanel), see the .csproj. No element tree here.
namespace System.Windows
{
    public enum RoutingStrategy
    {
        Tunnel,
        Bubble,
        Direct
    }

    public delegate void RoutedEventHandler(object sender, RoutedEventArgs e);

    public sealed class RoutedEvent
    {
        internal RoutedEvent(string name, RoutingStrategy routingStrategy, Type handlerType, Type ownerType)
        {
            Name = name;
            RoutingStrategy = routingStrategy;
            HandlerType = handlerType;
            OwnerType = ownerType;
        }

        public string Name { get; }
        public RoutingStrategy RoutingStrategy { get; }
        public Type HandlerType { get; }
        public Type OwnerType { get; }
    }

    public static class EventManager
    {
        public static RoutedEvent RegisterRoutedEvent(string name, RoutingStrategy routingStrategy, Type handlerType, Type ownerType) =>
            new RoutedEvent(name, routingStrategy, handlerType, ownerType);
    }

    public class RoutedEventArgs : EventArgs
    {
        public RoutedEventArgs()
        {
        }

        public RoutedEventArgs(RoutedEvent routedEvent) => RoutedEvent = routedEvent;

        public RoutedEventArgs(RoutedEvent routedEvent, object source) : this(routedEvent) => Source = source;

        public RoutedEvent RoutedEvent { get; set; }
        public object Source { get; set; }
    }
}
