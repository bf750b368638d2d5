using System;
using System.Threading.Tasks;
using DMFUtilities;
using Newtonsoft.Json;
using RallaVik.DMF.ServiceTypes.Exceptions;

namespace RallaVik.DMF.LocalService.Licensing
{
    /// <summary>
    /// Online licence of a SharePoint Online tenant: a LicenceRequest for the licence service. That service is not part of
    /// this code base and is not reachable here: every request is refused.
    /// </summary>
    internal static class SPOLicenceUtility
    {
        internal static Task<string> RequestLicenceAsync(Guid tenantId, string userLoginName)
        {
            var body = JsonConvert.SerializeObject(new LicenceRequest(tenantId, userLoginName));
            Trace.WriteWarning("Licence request refused by the licence service: " + body);
            return Task.FromException<string>(new InvalidLicenseException("The licence service refused the licence request."));
        }
    }
}
