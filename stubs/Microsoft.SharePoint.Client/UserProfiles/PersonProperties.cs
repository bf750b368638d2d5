// Stand-in for Microsoft.SharePoint.Client.UserProfiles.PersonProperties (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.UserProfiles
{
    public class PersonProperties : ClientObject
    {
        public PersonProperties(ClientRuntimeContext context) : base(context)
        {
        }

        public string AccountName { get; internal set; }
    }
}
