using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    /// <summary>
    /// Outcome of a licence check, with a status and a message, exposed to COM.
    /// </summary>
    [ComVisible(true)]
    [Guid("008BDB72-7701-487F-9285-6E084CC53909")]
    public interface ILicenceCheckResult
    {
        /// <summary>
        /// The Status of the Licence.
        /// </summary>
        LicenceStatus LicenceStatus { get; set; }

        /// <summary>
        /// The message associated with the Licence.
        /// </summary>
        string Message { get; set; }
    }
}
