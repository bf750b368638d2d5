/*
 * Contract for a licence check outcome: the status, the expiry date and a message;
 * LicenceCheckResult implements it.
 */
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces {
    [Guid("008BDB72-7701-487F-9285-6E084CC53909")]
    public interface ILicenceCheckResult {
        LicenceStatus LicenceStatus { get; set; }
        DateTime ExpiryDate { get; set; }
        string Message { get; set; }
    }
}
