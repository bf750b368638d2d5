using System;
using System.Threading.Tasks;
using DMFUtilities;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.ServiceTypes.Exceptions;

namespace RallaVik.DMF.LocalService.Licensing
{
    /// <summary>
    /// Trial (evaluation) licences, held by the online licence service. That service is not part of this code base and is
    /// not reachable here: no evaluation licence exists and a request for a new one is refused.
    /// </summary>
    internal static class EvaluationLicenseManager
    {
        private static EvaluationLicense s_current;

        internal static async Task RefreshAsync()
        {
            s_current = await GetExistingEvaluationLicenseAsync(Guid.Empty, Guid.Empty, "DMF");
        }

        internal static Task<EvaluationLicense> GetExistingEvaluationLicenseAsync(Guid tenantId, Guid userId, string productCode)
        {
            Trace.WriteInformation(string.Format("No evaluation licence of {0} for tenant {1}, user {2}: the licence service refused.", productCode, tenantId, userId));
            return Task.FromResult<EvaluationLicense>(null);
        }

        internal static Task<EvaluationLicense> RequestNewEvaluationLicenseAsync(EvaluationUser evaluationUser)
        {
            return Task.FromException<EvaluationLicense>(new InvalidLicenseException("The licence service refused the evaluation licence request."));
        }

        internal static Task<bool> DoesValidEvaluationLicenseExistAsync()
        {
            return Task.FromResult(s_current != null && s_current.ExpiryDate > DateTimeOffset.Now);
        }
    }
}
