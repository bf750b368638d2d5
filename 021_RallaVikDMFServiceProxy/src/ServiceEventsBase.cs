/*
 * Keeps a callback subscription to a local service alive. Construction builds a duplex
 * ServiceCallbackProxy that routes service callbacks to the derived instance, then starts the
 * first subscribe. When the channel faults, the handler detaches itself and subscribes again 30
 * seconds later, and this repeats for each fault.
 */
using System;
using System.Diagnostics;
using System.ServiceModel;
using System.Threading.Tasks;

namespace RallaVik.DMF.ServiceProxy
{
    public abstract class ServiceEventsBase
    {
        protected ServiceEventsBase()
        {
        }

        protected static int SessionId { get; } = Process.GetCurrentProcess().SessionId;
    }

    public abstract class ServiceEventsBase<T> : ServiceEventsBase
    {
        private readonly ServiceCallbackProxy<T> _callbackProxy;
        private readonly Action<T> _subscribeAction;

        protected ServiceEventsBase(
            string address,
            Action<T> checkReadyAction,
            Action<T> subscribeAction)
        {
            this._callbackProxy = new ServiceCallbackProxy<T>(address, this, checkReadyAction);
            this._subscribeAction = subscribeAction;
            // The subscribe task is not awaited, so the constructor returns before the service has
            // accepted the subscription.
            this.Subscribe();
        }

        protected void Subscribe()
        {
            // The fault handler is attached before the subscribe call, so a fault during the
            // subscription itself also schedules a retry.
            this._callbackProxy.RunOnChannelAsync(proxy =>
                {
                    // Subscribe to fault events from the underlying channel so we can emit a resubscribe event to the callbacks!
                    var communicationObject = proxy as ICommunicationObject;
                    if (communicationObject != null)
                    {
                        communicationObject.Faulted += ChannelFaultHandler;
                    }
                    this._subscribeAction(proxy);
                });
        }

        private void ChannelFaultHandler(object sender, EventArgs e)
        {
            var communicationObject = sender as ICommunicationObject;
            if (communicationObject != null)
            {
                // Detaching before scheduling keeps a channel that faults again from queuing
                // duplicate resubscriptions.
                communicationObject.Faulted -= ChannelFaultHandler;
            }

            Task.Delay(TimeSpan.FromSeconds(30))
                .ContinueWith(task => this.Subscribe());
        }
    }
}
