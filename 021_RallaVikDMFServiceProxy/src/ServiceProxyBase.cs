/*
 * Base class for typed WCF proxies to a local service process. It owns a lazily built channel
 * factory and a small queue of reusable open channels. Derived classes supply the factory and the
 * channel. GetChannelWithServiceStart starts the launcher when no service process is running in
 * this session, takes or creates a channel and runs the ready-check delegate, retrying on failure.
 * Callers hand healthy channels back through PutChannel and discard broken ones through
 * TryAbortChannelIfNotNull. Dispose aborts the pooled channels, and the factory too if it was ever
 * built.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.Collections.Concurrent;
using System.Runtime.Versioning;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceProxy.Utilities;
using System.Threading;

namespace RallaVik.DMF.ServiceProxy
{
    public abstract class ServiceProxyBase<T> : IDisposable
    {
        private const string BindingNamespace = "http://rallavik.com.au/localservices";
        /// <summary>
        /// Read once per closed generic type; it lets the process check ignore service processes
        /// that belong to other Windows sessions.
        /// </summary>
        private static int s_sessionId = Process.GetCurrentProcess().SessionId;
         protected const int MaxChannelCacheSize = 5;

        protected bool _disposed = false;
        /// <summary>
        /// MinValue means "not captured yet"; GetChannel stores the OperationTimeout of the first
        /// channel it creates here.
        /// </summary>
        protected TimeSpan _defaultOperationTimeout = TimeSpan.MinValue;
        protected readonly Lazy<ChannelFactory> _channelFactory;
        protected readonly string _address;
        /// <summary>
        /// Channels may be returned and taken from several threads, hence the concurrent queue;
        /// PutChannel only adds channels that are open.
        /// </summary>
        protected readonly ConcurrentQueue<IChannel> _channelCache = new ConcurrentQueue<IChannel>();
        protected readonly Action<T> _checkReadyOperation;

        protected abstract ChannelFactory CreateChannelFactory(Binding binding, EndpointAddress remoteAddress);
        protected abstract T CreateChannel();

        const string LocalServiceProcessName = @"RallaVik.DMF.LocalService";
        const string LocalServiceLauncherImageName = "LocalServiceLauncher.exe";

        protected ServiceProxyBase(string address, Action<T> checkReadyOperation)
        {
            _address = address;
            _checkReadyOperation = checkReadyOperation;

            // channel factory is expensive, so get out of constructor and delay until first time a service is used
            _channelFactory = new Lazy<ChannelFactory>(CreateChannelFactory);
        }

        /// <summary>
        /// Creates the binding, lets the derived class build the factory on it and enables
        /// task-based operations. It then raises MaxItemsInObjectGraph to int.MaxValue on each
        /// operation that has a DataContractSerializer behavior, so large replies are not rejected
        /// by the serializer's item limit.
        /// </summary>
        private ChannelFactory CreateChannelFactory()
        {
            var binding = LocalServiceChannel.CreateBinding(BindingNamespace);

            var channelFactory = CreateChannelFactory(binding, new EndpointAddress(_address));
            LocalServiceChannel.SupportTaskOperations(channelFactory.Endpoint);

            foreach (OperationDescription op in channelFactory.Endpoint.Contract.Operations)
            {
                DataContractSerializerOperationBehavior dataContractBehavior = op.Behaviors.Find<DataContractSerializerOperationBehavior>()
                                                                                      as DataContractSerializerOperationBehavior;
                if (dataContractBehavior != null)
                {
                    dataContractBehavior.MaxItemsInObjectGraph = int.MaxValue;
                }
            }

            return channelFactory;
        }

        /// <summary>
        /// Tries up to 30 times to get a channel that passes the ready check, starting the launcher
        /// when no local service process exists in this session. A failure is rethrown once
        /// the ready check has been running for more than 15 seconds, or when the last attempt
        /// fails.
        /// </summary>
        protected T GetChannelWithServiceStart(bool useChannelCache, out bool cachedChannel)
        {
            const int maxStartServiceRetries = 30;
            var sw = new Stopwatch();
            var retryDelay = TimeSpan.FromMilliseconds(500);
            cachedChannel = false;
            bool exeLaunched = false;
            T channel = default(T);

            // A successful ready check reaches the break below; a failure either rethrows or
            // sleeps and starts the next attempt.
            for (int retryCount = 0; retryCount < maxStartServiceRetries; ++retryCount)
            {
                try
                {
                    // if the process isn't running then ensure the local service is started first
                    if (!Process.GetProcessesByName(LocalServiceProcessName).Where(p => p.SessionId == s_sessionId).Any())
                    {
                        // The process check runs on every attempt, so the launcher can be started
                        // more than once; exeLaunched stays true from then on.
                        ServiceUtility.StartProcess(LocalServiceLauncherImageName);
                        exeLaunched = true;
                    }

                    // this will start the process through WAS and activation if it isn't already running
                    channel = GetChannel(useChannelCache, out cachedChannel);

                    // Restarted just before the ready check, so the 15-second limit covers only
                    // the last ready check and not the launch or channel creation. A check failing
                    // after 16 s is rethrown; one failing after 2 s is retried.
                    sw.Restart();
                    _checkReadyOperation(channel);
                }
                catch
                {
                    if (sw.ElapsedMilliseconds > 15000 || retryCount == maxStartServiceRetries - 1)
                    {
                        throw;
                    }

                    // The failed channel is dropped, not returned to the queue, and the cached
                    // flag is cleared so the caller is not told a stale channel was reused.
                    channel = default(T);
                    cachedChannel = false;

                    if (exeLaunched)
                    {
                        // Once the launcher has been started, the delay doubles from 500 ms to
                        // 1000 ms. It stays fixed across attempts, so 29 failed attempts sleep for
                        // at most about 29 s in total.
                        Thread.Sleep(new TimeSpan(Convert.ToInt64(Math.Ceiling(retryDelay.Ticks * 2.0))));
                    }
                    else
                    {
                        Thread.Sleep(retryDelay);
                    }

                    continue;
                }

                break;
            }

            return channel;
        }

         /// <summary>
         /// Takes channels from the queue, closing any that are no longer Opened, until an open one
         /// turns up or the queue is empty, and falls back to CreateChannel. For a reference type T
         /// the starting value is null.
         /// </summary>
         private T GetChannel(bool useChannelCache, out bool cachedChannel)
         {
             IChannel channel = default(T) as IChannel;
             cachedChannel = false;

             if (useChannelCache)
             {
                 while (_channelCache.TryDequeue(out channel))
                 {
                     if (channel != null)
                     {
                         if (channel.State == CommunicationState.Opened)
                             break;
                         else
                         {
                             try
                             {
                                 channel.Close();
                             }
                             catch { }
                         }
                     }
                 }
                 // When the queue runs dry, TryDequeue leaves null in channel, so a non-null value
                 // here is always an open pooled channel.
                 if (channel != null)
                     cachedChannel = true;
             }

             if (channel == null)
             {
                 channel = CreateChannel() as IChannel;
                 // Only the first created channel's timeout is recorded; later channels leave the
                 // stored value unchanged.
                 if (_defaultOperationTimeout == TimeSpan.MinValue)
                 {
                     _defaultOperationTimeout = ((IContextChannel)channel).OperationTimeout;
                 }
             }

             return (T)channel;
         }

         /// <summary>
         /// Open channels are queued until five are held. Any other channel, whether closed,
         /// faulted or beyond that count, is closed instead, and errors from Close are ignored.
         /// </summary>
         protected void PutChannel(IChannel channel)
         {
             if (channel == null)
                 return;

             if (channel.State == CommunicationState.Opened && _channelCache.Count < MaxChannelCacheSize)
             {
                 _channelCache.Enqueue(channel);
             }
             else
             {
                 try
                 {
                     channel.Close();
                 }
                 catch { }
             }
         }

         /// <summary>
         /// Abort is used instead of Close so a faulted channel is torn down without another round
         /// trip; channels already Closed are skipped and errors are ignored.
         /// </summary>
         protected static void TryAbortChannelIfNotNull(IChannel channel)
         {
             if (channel != null)
             {
                 try
                 {
                     if (channel.State != CommunicationState.Closed)
                     {
                         channel.Abort();
                     }
                 }
                 catch { }
             }
         }

         /// <summary>
         /// Runs once because of _disposed. Pooled channels are aborted before the factory, and any
         /// exception stops the cleanup without being reported.
         /// </summary>
         protected virtual void Dispose(bool disposing)
         {
             if (!_disposed)
             {
                 if (disposing)
                 {
                     IChannel channel;

                     try
                     {
                         while (_channelCache.TryDequeue(out channel))
                         {
                             if (channel != null)
                             {
                                 channel.Abort();
                                 (channel as IClientChannel)?.Dispose();
                             }
                         }

                         // The IsValueCreated check keeps Dispose from building the costly factory
                         // only to throw it away.
                         if (_channelFactory.IsValueCreated)
                         {
                             _channelFactory.Value.Abort();
                             (_channelFactory.Value as IDisposable)?.Dispose();
                         }
                     }
                     catch { }
                 }

                 _disposed = true;
             }
         }

         public void Dispose()
         {
             Dispose(true);
             GC.SuppressFinalize(this);
         }
     }
}
