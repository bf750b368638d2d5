using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading.Tasks;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// This class exposes a proxy to a given WCF service.
    /// This class allows for the creation of a Client proxy from a given service contract to allow easier remoting tasks from within Rallavik DMF.
    /// </summary>
    /// <typeparam name="T">The service contract</typeparam>
    public class ServiceProxy<T> : ServiceProxyBase<T>
    {
        // Max number of times we'll retry an operation an underlying IO exception might occur.
        private const int MaxRetryAttempts = 10;

        /// <summary>
        /// No setup beyond the base class.
        /// </summary>
        public ServiceProxy(string address, Action<T> checkReadyOperation) : base(address, checkReadyOperation)
        {
            // No-op
        }

        protected override ChannelFactory CreateChannelFactory(Binding binding, EndpointAddress remoteAddress)
        {
            return new ChannelFactory<T>(binding, remoteAddress);
        }

        protected override T CreateChannel()
        {
            return ((ChannelFactory<T>)_channelFactory.Value).CreateChannel();
        }

        public void RunOnChannel(Action<T> operation)
        {
            RunOnChannel(operation, 1.0);
        }

        /// <summary>
        /// The same call with the channel typed as TResult, the contract T or one derived from it; callers name the
        /// contract explicitly (RunOnChannel&lt;IContract&gt;(proxy => ...)).
        /// </summary>
        public void RunOnChannel<TResult>(Action<TResult> operation) where TResult : T
        {
            RunOnChannel(proxy => operation((TResult)(object)proxy), 1.0);
        }

        private void RunOnChannel(Action<T> operation, double operationTimeoutFactor)
        {
            // At most 10 attempts. FaultException is never retried because the service processed
            // the call and returned an error.
            bool allowRetry = true;
            int retryCount = 0;
            while (allowRetry && retryCount < MaxRetryAttempts)
            {
                retryCount++;

                // The out flag feeds the retry decision below; no retry follows an attempt on
                // which it came back false.
                var channel = (IChannel)GetChannelWithServiceStart(true, out bool serviceStarted);

                SetChannelTimeout(channel, operationTimeoutFactor);

                if (!serviceStarted)
                {
                    // Don't allow this operation to retry if the service was just started as an operation may have just executed after a service restart.
                    allowRetry = false;
                }

                try
                {
                    operation.Invoke((T)channel);
                    allowRetry = false;
                    // Returning the channel keeps it open for reuse; it is then cleared so finally
                    // does not abort it.
                    PutChannel(channel); // call put channel so we can reset the timer on the channel and ensure it's open for the timeout period of this.
                    channel = null; // don't rely on putchannel to flag this as null. This way it'll always be null exiting.
                    break;
                }
                catch (Exception ex)
                {
                    // When the exception is retryable, the finally block first aborts the failed
                    // channel and the next loop gets a new one.
                    if (allowRetry && retryCount < MaxRetryAttempts && !(ex is FaultException))
                    {
                        // Wrapping this method in a loop to allow tunneling problems (IOException) to be retried.
                        continue;
                    }
                    throw;
                }
                finally
                {
                    TryAbortChannelIfNotNull(channel);
                }
            }
        }

        /// <summary>
        /// Makes a single attempt with no retry, unlike RunOnChannel.
        /// </summary>
        public async Task RunOnChannelAsync(Func<T, Task> operation)
        {
            await RunOnChannelAsync(operation, 1.0);
        }

        private async Task RunOnChannelAsync(Func<T, Task> operation, double operationTimeoutFactor)
        {
            bool serviceStarted;
            // Passing false here, unlike the sync path, changes how the channel is obtained; the
            // started flag is ignored.
            IChannel channel = (IChannel)GetChannelWithServiceStart(false, out serviceStarted);

            SetChannelTimeout(channel, operationTimeoutFactor); 

            try
            {
                await operation.Invoke((T)channel);
                ((ICommunicationObject)channel).Close();
                channel = null;
            }
            finally
            {
                TryAbortChannelIfNotNull(channel);
            }
        }

        private void SetChannelTimeout(IChannel channel, double operationTimeoutFactor)
        {
            if (channel != null)
            {
                var timeout = _defaultOperationTimeout;

                if (operationTimeoutFactor != 1.0)
                {
                    // Scales the default timeout and rounds ticks up, e.g. 30 s × 1.5 = 45 s.
                    timeout = new TimeSpan(Convert.ToInt64(Math.Ceiling(_defaultOperationTimeout.Ticks * operationTimeoutFactor)));
                }

                ((IContextChannel)channel).OperationTimeout = timeout;
            }
        }
    }
}
