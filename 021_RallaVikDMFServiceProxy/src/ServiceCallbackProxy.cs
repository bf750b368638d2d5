using System;
using System.ServiceModel.Channels;
using System.Threading;
using System.Threading.Tasks;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// This is somewhat similar to the <see cref="ServiceProxy{T}"/>, but is intended to service
    /// communication that is simplex callback based - e.g. Service to Client.
    /// </summary>
    /// <typeparam name="T">The service contract for callback implementation.</typeparam>
    internal class ServiceCallbackProxy<T> : ServiceProxyBase<T>
    {
        private object _callbackImplementation;
        /// <summary>
        /// A count of one serializes operations so subscriptions never run at the same time.
        /// </summary>
        private SemaphoreSlim _channelSemaphore = new SemaphoreSlim(1, 1);

        public ServiceCallbackProxy(string address, object callbackImplementation, Action<T> checkReadyOperation)
            : base(address, checkReadyOperation)
        {
            _callbackImplementation = callbackImplementation;
        }

        protected override System.ServiceModel.ChannelFactory CreateChannelFactory(Binding binding, System.ServiceModel.EndpointAddress remoteAddress)
        {
            return new System.ServiceModel.DuplexChannelFactory<T>(_callbackImplementation, binding, remoteAddress);
        }

        protected override T CreateChannel()
        {
            return ((System.ServiceModel.DuplexChannelFactory<T>)_channelFactory.Value).CreateChannel();
        }

        /// <summary>
        /// Runs one operation at a time. The semaphore is released even if the operation throws,
        /// and the returned task then faults with that exception, so failures are reported to the
        /// caller.
        /// </summary>
        public Task RunOnChannelAsync(Action<T> operation)
        {
            return _channelSemaphore.WaitAsync()
                .ContinueWith(t =>
                    Task.Run(() =>
                     {
                         // After disposal the operation is skipped silently, but the semaphore is
                         // still released.
                         if (_disposed)
                         {
                             return;
                         }

                         var channel = (IChannel)GetChannelWithServiceStart(true, out _);

                         try
                         {
                             operation.Invoke((T)channel);
                             // Only a successful channel is returned for reuse; on failure it
                             // stays non-null and is aborted.
                             PutChannel(channel);
                             channel = null;
                         }
                         finally
                         {
                             TryAbortChannelIfNotNull(channel);
                         }
                     })
                )
                .Unwrap()
                .ContinueWith(t =>
                {
                    _channelSemaphore.Release();
                    t.GetAwaiter().GetResult();
                });
        }

        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            // The semaphore is disposed here, so a RunOnChannelAsync still waiting can fault on
            // release.
            if (disposing)
            {
                _callbackImplementation = null;
                _channelSemaphore.Dispose();
            }
        }
    }
}
