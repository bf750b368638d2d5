// Stand-in for Microsoft.SharePoint.Client.UserProfiles.PeopleManager (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client.UserProfiles
{
    public class PeopleManager : ClientObject
    {
        public PeopleManager(ClientRuntimeContext context) : base(context)
        {
        }

        /// <summary>A profile exists for every user known to a web of the farm.</summary>
        public PersonProperties GetMyProperties() => GetPropertiesFor(InMemoryFarm.CurrentUserLoginName);

        public PersonProperties GetPropertiesFor(string accountName)
        {
            bool known = InMemoryFarm.Sites.Any(s => s.RootWeb.SiteUsers.Any(u => u.LoginName.Equals(accountName, StringComparison.OrdinalIgnoreCase)))
                || accountName.Equals(InMemoryFarm.CurrentUserLoginName, StringComparison.OrdinalIgnoreCase);
            return new PersonProperties(Context) { Missing = !known, AccountName = known ? accountName : null };
        }
    }
}
