/*
 * Looks up one account name as a SharePoint user principal through the people.asmx web service.
 * The call runs through the base class's InvokeWebMethod, and its object result is cast back to
 * PrincipalInfo records.
 */
using RallaVik.DMF.Interop;
using System.Collections.Generic;
using System.Linq;
using RallaVik.DMF.CommandExtensions.SPPeopleService;

namespace RallaVik.DMF.CommandExtensions.DefaultPersonGroup
{
    /// <summary>
    /// Wraps the 'people.asmx' service provided by SharePoint
    /// </summary>
    internal class PeopleService : WebServiceBase<People>
    {
        internal PeopleService(string serverPath) : base(serverPath)
        {
            ServiceRelativePath = "/_vti_bin/people.asmx";
        }

        internal IEnumerable<PrincipalInfo> ResolveUser(string accountName)
        {
            // The account is sent as a one-element array. True asks SharePoint to add the user to
            // the site's user information list.
            return (IEnumerable<PrincipalInfo>)InvokeWebMethod(() => Service.ResolvePrincipals(new[] { accountName }, SPPrincipalType.User, true).AsEnumerable());
        }
    }
}
