/*
 * A validity check that reports its problems as text through an out parameter.
 */
namespace RallaVik.DMF.PnpCore.Domain.Common
{
    public interface IValidation
    {
        bool IsValid(out string validationMessages);
    }
}
