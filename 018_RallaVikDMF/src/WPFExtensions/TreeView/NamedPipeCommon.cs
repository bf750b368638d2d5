/*
 * Declares the error categories and handler signatures for a named pipe listener. The error enum
 * is byte-based and starts at 1, so 0 has no name.
 */
using System.IO.Pipes;

namespace RallaVik.DMF.WPFExtensions.TreeView
{
    public enum NamedPipeListenerErrorType : byte { BeginWaitForConnection=1, EndWaitForConnection, DeserializeMessage, CloseAndDisposePipe, NotifyMessageReceived }

    public delegate void NamedPipeMessageErrorHandler(object sender, NamedPipeListenerErrorEventArgs e);

    public delegate void NamedPipeMessageReceivedHandler<TMessage>(object sender, NamedPipeListenerMessageReceivedEventArgs<TMessage> e);
}
