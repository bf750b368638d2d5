using System;
using System.Linq;
using Microsoft.SharePoint.Client;

namespace DMFUtilities
{
    /// <summary>List tests of the local service (the DMFUtilities name its callers use).</summary>
    internal static class ListUtility
    {
        private const string SharedMailboxContentTypeId = "0x01005C0130DE17ED7042A6BC84CEE94BCF8800108903";

        /// <summary>True when the list holds the shared-mailbox e-mail content type (or one derived from it).</summary>
        internal static bool IsSharedMailbox(Guid listId, ClientContext context)
        {
            var contentTypes = context.Web.Lists.GetById(listId).ContentTypes;
            context.Load(contentTypes, c => c.Include(ct => ct.Id));
            context.ExecuteQuery();
            return contentTypes.Any(ct => ct.Id.StringValue.StartsWith(SharedMailboxContentTypeId, StringComparison.OrdinalIgnoreCase));
        }
    }
}
