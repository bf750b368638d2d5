/*
 * Concrete licence check result with a parameterless constructor, marked Serializable; ExpiryDate
 * stays DateTime.MinValue unless it is set.
 */
using System;
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.Response { 
    [Serializable]
    public class LicenceCheckResult : ILicenceCheckResult {
        public LicenceStatus LicenceStatus { get; set; }
        public DateTime ExpiryDate { get; set; }
        public string Message { get; set; }
        public LicenceCheckResult() { }
    }
}
