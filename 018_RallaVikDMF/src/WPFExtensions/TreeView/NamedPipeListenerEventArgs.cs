using System;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    public class NamedPipeListenerMessageReceivedEventArgs<TMessage> : EventArgs
    {
        public NamedPipeListenerMessageReceivedEventArgs(TMessage message)
        {
            Message = message;
        }

        public TMessage Message { get; }
    }

    public class NamedPipeListenerErrorEventArgs : EventArgs
    {
        public NamedPipeListenerErrorEventArgs(NamedPipeListenerErrorType errorType, Exception exception)
        {
            ErrorType = errorType;
            Exception = exception;
        }

        /// <summary>
        /// The step of the listener that failed.
        /// </summary>
        public NamedPipeListenerErrorType ErrorType { get; }

        public Exception Exception { get; }
    }
}
