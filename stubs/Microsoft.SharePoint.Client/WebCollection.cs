// Stand-in for Microsoft.SharePoint.Client.WebCollection (SharePoint CSOM, not served here).
using System;
using System.Linq;

namespace Microsoft.SharePoint.Client
{
    public class WebCollection : ClientObjectCollection<Web>
    {
        private readonly Web _parent;

        public WebCollection(ClientRuntimeContext context, Web parent) : base(context)
        {
            _parent = parent;
        }

        /// <summary>Creates the sub web below the parent web, as the server does.</summary>
        public Web Add(WebCreationInformation parameters)
        {
            string url = _parent.Url + "/" + parameters.Url;
            if (string.IsNullOrWhiteSpace(parameters.Url) || Items.Any(w => w.Url.Equals(url, StringComparison.OrdinalIgnoreCase)))
            {
                InMemoryFarm.Fail($"A site already exists at URL \"{url}\".");
                return new Web(Context) { Missing = true, Url = url };
            }
            Web web = Web.Create(_parent.Context, _parent.Site, _parent, url, parameters.Title, parameters.WebTemplate, parameters.Language);
            web.Description = parameters.Description;
            web.HasUniqueRoleAssignments = !parameters.UseSamePermissionsAsParentSite;
            web.Navigation.UseShared = true;
            return AddItem(web);
        }
    }
}
