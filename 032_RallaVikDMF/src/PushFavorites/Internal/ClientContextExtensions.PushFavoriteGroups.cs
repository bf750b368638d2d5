using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;

namespace RallaVik.DMF.PushFavorites.Internal
{
    public static partial class ClientContextExtensions
    {
        /// <summary>
        /// Sets each subscription's Group to the term of its mvFavoriteGroup value, with the term's path; a
        /// subscription without a group, or whose term is gone, keeps none.
        /// </summary>
        public static void LoadPushFavoriteGroups(this ClientContext context, IEnumerable<Subscription> subscriptions)
        {
            var grouped = subscriptions
                .Select(s => (Subscription: s, Value: s.Item["mvFavoriteGroup"] as TaxonomyFieldValue))
                .Where(s => Guid.TryParse(s.Value?.TermGuid, out _))
                .ToList();
            if (!grouped.Any())
                return;

            var termStore = TaxonomySession.GetTaxonomySession(context).GetDefaultSiteCollectionTermStore();
            foreach (var (subscription, value) in grouped)
            {
                subscription.Group = termStore.GetTerm(new Guid(value.TermGuid));
                context.Load(subscription.Group, t => t.Id, t => t.PathOfTerm);
            }

            context.ExecuteQuery();
            foreach (var (subscription, _) in grouped.Where(s => s.Subscription.Group.ServerObjectIsNull == true))
            {
                subscription.Group = null;
            }
        }
    }
}
