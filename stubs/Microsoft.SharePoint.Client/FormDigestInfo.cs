// Stand-in for Microsoft.SharePoint.Client.FormDigestInfo (SharePoint CSOM, not served here).
using System;

namespace Microsoft.SharePoint.Client
{
    public class FormDigestInfo
    {
        public string DigestValue { get; set; }

        public DateTime Expiration { get; set; }
    }
}
