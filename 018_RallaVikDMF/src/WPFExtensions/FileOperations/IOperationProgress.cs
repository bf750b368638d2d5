/*
 * Counts processed items through Increment, and lets callers disable the cancel and hide buttons.
 */
namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    public interface IOperationProgress
    {
        int ProcessedCount { get; }

        void Increment();

        bool DisableCancelButton { get; set; }

        bool DisableHideButton { get; set; }
    }
}
