/*
 * Decides whether an Outlook item, passed as an untyped object, is a stub.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Email
{
    [ComVisible(true), Guid("3894AA46-9DBC-4C95-B85B-487BDC1D14BF")]
    public interface IStubDefinition
    {
        bool IsStub(object outlookItem);
    }
}
