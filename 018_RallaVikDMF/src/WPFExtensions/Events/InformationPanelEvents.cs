/*
 * Registers two bubbling routed events for showing and hiding an information panel, plus the
 * argument type that carries the panel content. Either event raised on a child element travels up
 * the element tree until an ancestor handles it.
 */
using RallaVik.DMF.WPFExtensions.Controls;
using System.Windows;

namespace RallaVik.DMF.WPFExtensions.Events
{
    public class InformationPanelEvents
    {
        public InformationPanelEvents()
        {
        }

        public static readonly RoutedEvent ShowEvent =
            EventManager.RegisterRoutedEvent("Show", RoutingStrategy.Bubble, typeof(InformationPanelRoutedEventHandler),
                typeof(InformationPanelEvents));

        /// <summary>
        /// Hide is registered with the plain RoutedEventHandler, so it carries no panel model.
        /// </summary>
        public static readonly RoutedEvent HideEvent =
            EventManager.RegisterRoutedEvent("Hide", RoutingStrategy.Bubble, typeof(RoutedEventHandler),
                typeof(InformationPanelEvents));
    }

    public class InformationPanelRoutedEventArgs : RoutedEventArgs
    {
        public InformationPanelRoutedEventArgs(RoutedEvent routedEvent, InformationPanelModel panelInfo)
            : base(routedEvent)
        {
            PanelInfo = panelInfo;
        }

        /// <summary>
        /// This overload also records the element that raised the event as its source.
        /// </summary>
        public InformationPanelRoutedEventArgs(RoutedEvent routedEvent, object source, InformationPanelModel panelInfo)
            : base(routedEvent, source)
        {
            PanelInfo = panelInfo;
        }

        public InformationPanelModel PanelInfo { get; private set; }
    }
}
