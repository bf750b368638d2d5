using System.Runtime.InteropServices;
using msol = Microsoft.Office.Interop.Outlook;

namespace RallaVik.DMF.Extensibility.Email
{
    /// <summary>
    /// Exposes the Outlook Application object so plug-ins can work on the same Outlook session as
    /// the add-in.
    /// </summary>
    [ComVisible(true), Guid("459B114F-109E-4670-A553-B0761CA11D68")]
    public interface IDmfOutlookAddIn
    {
        msol.Application Application { get; }
    }
}
