/*
 * A progress callback signature plus the kinds of progress event it reports, from start through to
 * retry.
 */
namespace RallaVik.DMF.PnpCore.Domain.Progress
{
    public delegate void ProgressDelegate(Progress progress, ProgressType progressType);

    public enum ProgressType
    {
        LogStart = 1,
        LogValidation = 2,
        LogIncrement = 3,
        UpdateMessage = 4,
        LogRetry = 5
    }
}
