// Stand-in for Microsoft.SharePoint.Client.UserProfiles.PersonProperties (SharePoint CSOM, not served here).
namespace Microsoft.SharePoint.Client.UserProfiles
{
    public class PersonProperties : ClientObject
    {
        public PersonProperties(ClientRuntimeContext context) : base(context)
        {
        }

        public string AccountName { get; internal set; }

        /// <summary>The OneDrive site of the person; the stand-in farm holds none.</summary>
        public string PersonalUrl { get; internal set; }

        /// <summary>The profile's properties; the stand-in farm holds none.</summary>
        public System.Collections.Generic.Dictionary<string, string> UserProfileProperties { get; } = new System.Collections.Generic.Dictionary<string, string>();
    }
}
