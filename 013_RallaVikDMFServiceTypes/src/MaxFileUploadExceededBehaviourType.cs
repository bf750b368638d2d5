/*
 * Four outcomes numbered from 0, so the default value is Error.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public enum MaxFileUploadExceededBehaviourType
    {
        Error = 0,
        Warning,
        Ok,
        Fail
    }
}
