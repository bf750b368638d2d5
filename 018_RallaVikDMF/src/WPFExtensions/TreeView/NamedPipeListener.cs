using System;
using System.IO.Pipes;
using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    /// <summary>
    /// Receives messages that other processes send with SendMessage on a named pipe: one serialized TMessage per
    /// connection. After Start it waits for the next connection until disposed; a failing step raises Error.
    /// </summary>
    public class NamedPipeListener<TMessage> : IDisposable
    {
        public const string DefaultPipeName = "RallaVik.DMF.NamedPipeListener";

        private readonly string _pipeName;
        private NamedPipeServerStream _pipe;
        private volatile bool _disposed;

        public NamedPipeListener(string pipeName = DefaultPipeName)
        {
            _pipeName = pipeName;
        }

        public event NamedPipeMessageReceivedHandler<TMessage> MessageReceived;
        public event NamedPipeMessageErrorHandler Error;

        public void Start()
        {
            try
            {
                _pipe = new NamedPipeServerStream(_pipeName, PipeDirection.In, NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
                _pipe.BeginWaitForConnection(OnConnection, _pipe);
            }
            catch (Exception ex)
            {
                OnError(NamedPipeListenerErrorType.BeginWaitForConnection, ex);
            }
        }

        /// <summary>
        /// Connects to the listener on the pipe and writes the message; throws a TimeoutException when none listens.
        /// </summary>
        public static void SendMessage(TMessage message, string pipeName = DefaultPipeName, int timeoutMilliseconds = 5000)
        {
            using (var pipe = new NamedPipeClientStream(".", pipeName, PipeDirection.Out))
            {
                pipe.Connect(timeoutMilliseconds);
                new DataContractSerializer(typeof(TMessage)).WriteObject(pipe, message);
            }
        }

        private void OnConnection(IAsyncResult result)
        {
            var pipe = (NamedPipeServerStream)result.AsyncState;
            TMessage message = default;
            bool received = false;
            try
            {
                pipe.EndWaitForConnection(result);
                try
                {
                    message = (TMessage)new DataContractSerializer(typeof(TMessage)).ReadObject(pipe);
                    received = true;
                }
                catch (Exception ex)
                {
                    OnError(NamedPipeListenerErrorType.DeserializeMessage, ex);
                }
            }
            catch (Exception ex)
            {
                if (!_disposed)
                    OnError(NamedPipeListenerErrorType.EndWaitForConnection, ex);
            }

            try
            {
                pipe.Dispose();
            }
            catch (Exception ex)
            {
                OnError(NamedPipeListenerErrorType.CloseAndDisposePipe, ex);
            }

            if (received)
            {
                try
                {
                    MessageReceived?.Invoke(this, new NamedPipeListenerMessageReceivedEventArgs<TMessage>(message));
                }
                catch (Exception ex)
                {
                    OnError(NamedPipeListenerErrorType.NotifyMessageReceived, ex);
                }
            }

            if (!_disposed)
                Start();
        }

        private void OnError(NamedPipeListenerErrorType errorType, Exception exception)
        {
            Error?.Invoke(this, new NamedPipeListenerErrorEventArgs(errorType, exception));
        }

        public void Dispose()
        {
            _disposed = true;
            _pipe?.Dispose();
        }
    }
}
