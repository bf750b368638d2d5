using System.Collections;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Email
{
    /// <summary>
    /// The emails of an email upload (IEmailUpload items).
    /// </summary>
    [ComVisible(true)]
    public interface IEmailUploadResult
    {
        IList Items { get; }
    }
}
