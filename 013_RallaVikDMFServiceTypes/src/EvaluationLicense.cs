/*
 * Serializable record of an evaluation licence: tenant, user, product code and an offset-aware
 * expiry time.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    [Serializable]
    public class EvaluationLicense
    {
        public Guid TenantId { get; set; }
        public Guid UserId { get; set; }
        public string UserName { get; set; }
        public string ProductCode { get; set; }
        public DateTimeOffset ExpiryDate { get; set; }
    }
}
