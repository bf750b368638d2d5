namespace RallaVik.SharePoint.Types
{
    /// <summary>
    /// Abstract trace provider
    /// </summary>
    public interface ITraceProvider
    {
        /// <summary>
        /// Adds a new entry with the specified message as a 'Information' entry in the tracing log
        /// </summary>
        /// <param name="message">Message</param>
        void WriteInformation(string message);

        /// <summary>
        /// Adds a new entry with the specified message as a 'Warning' entry in the tracing log
        /// </summary>
        /// <param name="message">Message</param>
        void WriteWarning(string message);

        /// <summary>
        /// Adds a new entry with the specified message as a 'Error' entry in the tracing log
        /// </summary>
        /// <param name="message">Message</param>
        void WriteError(string message);
    }

    /// <summary>
    /// All writes are silently dropped until Provider is set.
    /// </summary>
    public static class Logger
    {
        public static ITraceProvider Provider { get; set; }

        public static void WriteError(string message)
        {
            Provider?.WriteError(message);
        }

        public static void WriteWarning(string message)
        {
            Provider?.WriteWarning(message);
        }

        public static void WriteInformation(string message)
        {
            Provider?.WriteInformation(message);
        }
    }
}
