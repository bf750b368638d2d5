using System;
using System.Net.Sockets;
using System.ServiceModel;
using System.Threading.Tasks;
using System.ServiceModel.Channels;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// Mono's client channel aborts, with itself, the channel factory it was made by, and that factory aborts every
    /// channel it made: one aborted channel (as ServiceProxy aborts a failed one) leaves the ChannelFactory&lt;T&gt;
    /// disposed for good. On Windows an abort ends only that channel. Under Mono this element, outermost in the
    /// local service's binding, gives clients a factory whose Abort leaves it and its other channels open (each
    /// channel still aborts itself); Close closes it as before. Hosts are not touched.
    /// Mono 6.8's TCP channel listener can miss the wake-up of a connection accepted while its accept loop is between
    /// finding no queued connection and starting to wait; that client then waits for ever on the preamble ack (the
    /// listener waits up to the receive timeout, which is unbounded here). While a channel of this factory is still
    /// opening after a few seconds, a bare connection to the same port wakes the listener, which takes the queued
    /// client first and drops the bare one.
    /// </summary>
    internal class MonoChannelAbortBindingElement : BindingElement
    {
        public override BindingElement Clone() => new MonoChannelAbortBindingElement();

        public override T GetProperty<T>(BindingContext context) => context.GetInnerProperty<T>();

        public override IChannelFactory<TChannel> BuildChannelFactory<TChannel>(BindingContext context) =>
            new Factory<TChannel>(context.BuildInnerChannelFactory<TChannel>());

        private class Factory<TChannel> : IChannelFactory<TChannel>
        {
            private readonly IChannelFactory<TChannel> _inner;

            public Factory(IChannelFactory<TChannel> inner)
            {
                _inner = inner;
            }

            // Public, not explicit: Mono's client runtime looks CreateChannel(EndpointAddress, Uri) up by reflection.
            public TChannel CreateChannel(EndpointAddress to) => CreateChannel(to, to.Uri);

            public TChannel CreateChannel(EndpointAddress to, Uri via)
            {
                var channel = _inner.CreateChannel(to, via);
                ((ICommunicationObject)channel).Opening += (sender, e) => Task.Run(() => WakeListenerWhileOpening((ICommunicationObject)sender, via));
                return channel;
            }

            private static async Task WakeListenerWhileOpening(ICommunicationObject channel, Uri via)
            {
                for (int attempt = 0; attempt < 10; attempt++)
                {
                    await Task.Delay(TimeSpan.FromSeconds(3)).ConfigureAwait(false);
                    if (channel.State != CommunicationState.Opening)
                        return;
                    try
                    {
                        using (var wake = new TcpClient())
                            wake.Connect(via.Host, via.Port);
                    }
                    catch (SocketException)
                    {
                        return;
                    }
                }
            }
            public T GetProperty<T>() where T : class => _inner.GetProperty<T>();
            public CommunicationState State => _inner.State;

            public void Abort() { }

            public void Open() => _inner.Open();
            public void Open(TimeSpan timeout) => _inner.Open(timeout);
            public IAsyncResult BeginOpen(AsyncCallback callback, object state) => _inner.BeginOpen(callback, state);
            public IAsyncResult BeginOpen(TimeSpan timeout, AsyncCallback callback, object state) => _inner.BeginOpen(timeout, callback, state);
            public void EndOpen(IAsyncResult result) => _inner.EndOpen(result);
            public void Close() => _inner.Close();
            public void Close(TimeSpan timeout) => _inner.Close(timeout);
            public IAsyncResult BeginClose(AsyncCallback callback, object state) => _inner.BeginClose(callback, state);
            public IAsyncResult BeginClose(TimeSpan timeout, AsyncCallback callback, object state) => _inner.BeginClose(timeout, callback, state);
            public void EndClose(IAsyncResult result) => _inner.EndClose(result);

            public event EventHandler Closed { add => _inner.Closed += value; remove => _inner.Closed -= value; }
            public event EventHandler Closing { add => _inner.Closing += value; remove => _inner.Closing -= value; }
            public event EventHandler Faulted { add => _inner.Faulted += value; remove => _inner.Faulted -= value; }
            public event EventHandler Opened { add => _inner.Opened += value; remove => _inner.Opened -= value; }
            public event EventHandler Opening { add => _inner.Opening += value; remove => _inner.Opening -= value; }
        }
    }
}
