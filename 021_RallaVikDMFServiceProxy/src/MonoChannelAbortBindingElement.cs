using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading.Tasks;

namespace RallaVik.DMF.ServiceProxy
{
    /// <summary>
    /// Mono's client channel aborts, with itself, the channel factory it was made by, and that factory aborts every
    /// channel it made: one aborted channel (as ServiceProxy aborts a failed one) leaves the ChannelFactory&lt;T&gt;
    /// disposed for good. On Windows an abort ends only that channel. Under Mono this element, outermost in the
    /// local service's binding, gives clients a factory whose Abort leaves it and its other channels open (each
    /// channel still aborts itself); Close closes it as before. Hosts are not touched.
    /// Mono 6.8's TCP channel listener now and then loses a connection it accepted, and Mono's client then waits for
    /// ever on the preamble ack; a channel of this factory still opening after ten seconds is aborted, so that its Open
    /// fails with an IOException and the caller's retry (ServiceProxy.RunOnChannel) opens a new one.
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
                ((ICommunicationObject)channel).Opening += (sender, e) => Task.Run(() => AbortIfStillOpening((ICommunicationObject)sender));
                return channel;
            }

            private static async Task AbortIfStillOpening(ICommunicationObject channel)
            {
                await Task.Delay(TimeSpan.FromSeconds(10)).ConfigureAwait(false);
                if (channel.State == CommunicationState.Opening)
                    channel.Abort();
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
