/*
 * Describes a cancellable batch operation by its destination, total item count and the labels for
 * its type and verb.
 */
namespace RallaVik.DMF.WPFExtensions.FileOperations
{
    public interface IOperation
    {
        string DestinationTitle { get; }

        string DestinationPath { get; }

        int TotalCount { get; }

        void Cancel();

        string OperationType { get; }

        string OperationVerb { get; }
    }
}
