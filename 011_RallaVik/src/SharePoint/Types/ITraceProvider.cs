/*
 * Defines a trace sink with error, warning and information levels, each taking only a message
 * string.
 */
namespace RallaVik.SharePoint.Types
{
    public interface ITraceProvider
    {
        void WriteError(string message);

        void WriteWarning(string message);

        void WriteInformation(string message);
    }
}
