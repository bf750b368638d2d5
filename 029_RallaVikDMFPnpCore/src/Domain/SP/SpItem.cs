/*
 * Small value types for items and users. A claim is a prefix placed before decoded logins. A
 * context pairs an item with a URL segment. A user has a login name and, optionally, a decoded
 * login and a claim. An item records its scope and its URLs, and SpItem.GetSiteUrl picks which
 * stored URL counts as the site URL from that scope.
 */
using RallaVik.Solutions.Provisioning.Shared.Helpers;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
    public class SpClaim
    {
        public string Prefix { get; private set; }

        public SpClaim(string prefix)
        {
            Prefix = prefix;
        }

        /// <summary>
        /// Plain concatenation: prefix 'X|' and login 'user' give 'X|user'.
        /// </summary>
        public string AddClaimPrefix(string decodedLogin)
            => Prefix + decodedLogin;
    }

    public class SpContext
    {
        public SpItem SpItem { get; private set; }

        public string UrlSegment { get; private set; }

        public SpContext(SpItem spItem, string urlSegment)
        {
            this.SpItem = spItem;
            UrlSegment = urlSegment;
        }
    }

    public class SpUser
    {
        public string LoginName { get; private set; }

        public string DecodedLoginName { get; private set; }

        public SpClaim SpClaim { get; private set; }
        /// <summary>
        /// Returns a new SpClaim with the same prefix. It needs SpClaim set by the three-argument
        /// constructor, since the one-argument constructor leaves it null and the access then
        /// throws.
        /// </summary>
        public SpClaim GetCloneSpClaim() => new SpClaim(this.SpClaim.Prefix);

        public SpUser(
            string loginName
            )
        {
            LoginName = loginName;
        }

        public SpUser(
            string loginName,
            string decodedLoginName,
            SpClaim spClaim
            )
            : this(
                  loginName
                  )
        {
            DecodedLoginName = decodedLoginName;
            this.SpClaim = spClaim;
        }
    }

    public class SpItem
    {
        public SpScope ItemSpScope { get; }

        public string ItemUrl { get; }

        public string ParentSiteUrl { get; }
        public string WebApplicationUrl { get; }

        public SpItem(
            SpScope spScope,
            string itemUrl,
            string parentSiteUrl,
            string webApplicationUrl
            )
        {
            ItemSpScope = spScope;
            ItemUrl = itemUrl;
            ParentSiteUrl = parentSiteUrl;
            WebApplicationUrl = webApplicationUrl;
        }

        public bool IsItemScope(SpScope spScope) => ItemSpScope.Equals(spScope);

        /// <summary>
        /// A list maps to its parent site URL, a site collection or site to its own URL, and a web
        /// application to the web application URL.
        /// </summary>
        public string GetSiteUrl()
        {
            switch (ItemSpScope)
            {
                case SpScope.SiteList:
                    return ParentSiteUrl;
                case SpScope.SiteCollection:
                case SpScope.Site:
                    return ItemUrl;
                case SpScope.WebApplication:
                    return WebApplicationUrl;
            }
            // Any other scope throws, naming this method and the scope's numeric value.
            throw new ProvisioningException(
                string.Format(
                    "{0} called for SpItem with scope of {1}",
                    MethodBase.GetCurrentMethod().Name,
                    (int)ItemSpScope
                    ));
        }
    }
}
