/*
 * Possible outcomes of an operation, including an unlicensed case alongside success, warning,
 * error and already-exists.
 */
namespace RallaVik.Solutions.Provisioning.Utilities.Domain.Operation
{
    public enum OperationResultType
    {
        AlreadyExists,
        Error,
        Success,
        Unlicenced,
        Warning
    }
}
