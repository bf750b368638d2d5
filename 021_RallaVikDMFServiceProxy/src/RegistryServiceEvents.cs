/*
 * Receives duplex callbacks from the registry service on the PipeDMFRegistry address and re-raises
 * them as the ServersUpdated and UserOptionsChanged events. Through the base class, the single
 * Current instance calls RegistrySubscribe when it is built and again after each channel fault.
 */
using System;
using System.ServiceModel;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.ServiceContracts;

namespace RallaVik.DMF.ServiceProxy
{
    [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
    public class RegistryServiceEvents : ServiceEventsBase<IRegistryServices>, IRegistryCallbacks
    {
        public event EventHandler<EventArgs> ServersUpdated;
        public event EventHandler<UserOptionsChangedEventArgs> UserOptionsChanged;

        private RegistryServiceEvents()
            : base(
                  LocalServiceChannel.GetAddress("PipeDMFRegistry"),
                  proxy => proxy.CheckReady(),
                  proxy => proxy.RegistrySubscribe())
        {

        }

        void IRegistryCallbacks.ServersUpdated()
        {
            // EventArgs.Empty is passed, so no server list travels with this event.
            ServersUpdated?.Invoke(this, EventArgs.Empty);
        }

        void IRegistryCallbacks.UserOptionsChanged(UserOptions newoptions)
        {
            UserOptionsChanged?.Invoke(this, new UserOptionsChangedEventArgs(newoptions));
        }

        public static RegistryServiceEvents Current { get; } = new RegistryServiceEvents();
    }
}
