/*
 * Reads a user's profile properties from the userprofileservice.asmx web service of the given
 * server path. The call is routed through the base class's InvokeWebMethod, and its object result
 * is cast back to PropertyData records.
 */
using RallaVik.DMF.Interop;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.CommandExtensions.SPUserProfileService;

namespace RallaVik.DMF.CommandExtensions.DefaultPersonGroup
{
    /// <summary>
    /// Wraps the 'userprofileservice.asmx' service provided by SharePoint
    /// </summary>
    internal class UserProfileService : WebServiceBase<SPUserProfileService.UserProfileService>
    {
        internal UserProfileService(string serverPath) : base(serverPath)
        {
            ServiceRelativePath = "/_vti_bin/userprofileservice.asmx";
        }

        private SPUserProfileService.UserProfileService ServiceObject => Service;

        internal IEnumerable<PropertyData> GetUserProfileByName(string accountName)
        {
            // The account name is forwarded unchanged; UserProfileUtility passes null here.
            return (IEnumerable<PropertyData>)InvokeWebMethod(() => ServiceObject.GetUserProfileByName(accountName).AsEnumerable());
        }
    }
}
