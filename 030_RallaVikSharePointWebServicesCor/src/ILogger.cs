namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// The caller's log, set in CallerSettings.logger.
    /// </summary>
    public interface ILogger
    {
        void LogError(string message);
        void LogInformation(string message);
        void LogWarning(string message);
    }
}
