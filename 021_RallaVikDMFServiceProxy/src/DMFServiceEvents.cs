/*
 * Receives duplex callbacks from the local DMF service on the async-proxy pipe address and raises
 * each progress notification as a .NET event. The one Current instance subscribes as it is built
 * and, through the base class, subscribes again after a channel fault.
 */
using System;
using System.ServiceModel;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// With Multiple concurrency and no synchronization context, ProgressPercentUpdated handlers
    /// may run at the same time on worker threads.
    /// </summary>
    [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
    public class DMFServiceEvents : ServiceEventsBase<IDMFServiceAsyncCallbacks>, IDMFServiceCallbacks
    {
        public event EventHandler<ProgressPercentUpdatedEventArgs> ProgressPercentUpdated;

        private DMFServiceEvents()
            : base(
                  LocalServiceChannel.GetAddress("PipeDMFServiceAsyncProxy"),
                  proxy => proxy.CheckReady(),
                  proxy => proxy.Subscribe())
        {

        }

        void IDMFServiceCallbacks.CheckReady()
        {

        }

        void IDMFServiceCallbacks.UpdateProgressPercent(FileProgressNotification notification)
        {
            this.ProgressPercentUpdated?.Invoke(this, new ProgressPercentUpdatedEventArgs(notification));
        }

        public static DMFServiceEvents Current { get; } = new DMFServiceEvents();
    }
}
