using System;
using System.Runtime.Serialization;

namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    /// <summary>
    /// The protected serialization constructor below and this attribute must both stay for the type
    /// to cross a remoting boundary. Any added field also needs to be written to and read from
    /// SerializationInfo.
    /// </summary>
    [Serializable()]
    public class FileCopyMoveException : Exception
    {
        public FileCopyMoveException() : base() { }
        public FileCopyMoveException(string message) : base(message) { }
        public FileCopyMoveException(string message, System.Exception inner) : base(message, inner) { }

        // A constructor is needed for serialization when an
        // exception propagates from a remoting server to the client.
        protected FileCopyMoveException(System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }

    /// <summary>
    /// Same pattern as FileCopyMoveException; the same rules apply to any added state.
    /// </summary>
    [Serializable()]
    public class CopyJobException : Exception
    {
        public CopyJobException() : base() { }
        public CopyJobException(string message) : base(message) { }
        public CopyJobException(string message, System.Exception inner) : base(message, inner) { }

        // A constructor is needed for serialization when an
        // exception propagates from a remoting server to the client.
        protected CopyJobException(System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
    }
}
