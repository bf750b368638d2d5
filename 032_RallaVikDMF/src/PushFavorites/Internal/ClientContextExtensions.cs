/*
 * Reads a subscriber's rows from the "Subscriptions" list through the SharePoint client object
 * model, then runs a second query for the people those rows follow. GetPushFavoriteSubscriptions
 * makes one ExecuteQuery round trip, and a second only when some row has an mvFollowing value.
 * BuildQuery turns the followed user ids into one nested CAML Or condition for that second query.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Client;
using Microsoft.SharePoint.Client.Taxonomy;

namespace RallaVik.DMF.PushFavorites.Internal
{
    public static partial class ClientContextExtensions
    {
        public static void GetPushFavoriteSubscriptions(this ClientContext context, int subscriberId, out List<Subscription> subscriptions, out List<Subscription> followingSubscriptions)
        {
            // Assigned first so the out parameter is an empty list when no row follows anyone and
            // the second query is skipped.
            followingSubscriptions = new List<Subscription>();
            CamlQuery camlQuery = new CamlQuery();
            camlQuery.ViewXml =
                @"<View Scope='Default'><Query><Where><Eq><FieldRef Name='mvSubscriber' LookupId='TRUE'/><Value Type='User'>" +
                subscriberId + "</Value></Eq></Where></Query>" +
                @"<ViewFields><FieldRef Name='Title' /><FieldRef Name='mvSubscriber' /><FieldRef Name='mvSubscriptionUrl' /><FieldRef Name='mvFollowing' /><FieldRef Name='mvFavoriteType' /><FieldRef Name='mvFavoriteGroup' /></ViewFields><RowLimit>2000</RowLimit></View>";
            List list = context.Web.Lists.GetByTitle("Subscriptions");
            var items = list.GetItems(camlQuery);
            context.Load(items);
            context.ExecuteQuery();
            // Only rows with a subscription URL become Subscription objects, but rows with only
            // mvFollowing still feed the second query.
            subscriptions = items.Where(x => x["mvSubscriptionUrl"] != null).ToList().ConvertAll(x => new Subscription(x));
            var subsQuery = items.Where(x => x["mvFollowing"] != null).ToList();
            if (subsQuery.Any())
            {
                // Ids from every mvFollowing value are de-duplicated, and each becomes a leaf
                // matching that user's own rows with no mvFollowing. This returns their
                // subscriptions, not their own follow rows.
                string subsQueryXml = BuildQuery(subsQuery.SelectMany(x => ((FieldUserValue[])x["mvFollowing"]).Select(u => u.LookupId)).Distinct().Select(x => x.ToString()).ToList(), "Or",
                    "<Query><Where>{0}</Where></Query>",
                    "<And><Eq><FieldRef Name='mvSubscriber' LookupId='TRUE'/><Value Type='User'>{0}</Value></Eq><IsNull><FieldRef Name='mvFollowing' /></IsNull></And>");
                CamlQuery followingQuery = new CamlQuery();
                followingQuery.ViewXml =
                    @"<View Scope='Default'>" + subsQueryXml +
                    @"<ViewFields><FieldRef Name='Title' /><FieldRef Name='mvSubscriber' /><FieldRef Name='mvSubscriptionUrl' /><FieldRef Name='mvFollowing' /><FieldRef Name='mvFavoriteType' /><FieldRef Name='mvFavoriteGroup' /></ViewFields><RowLimit>2000</RowLimit></View>";
                ListItemCollection followingItems = list.GetItems(followingQuery);
                context.Load(followingItems);
                context.ExecuteQuery();

                followingSubscriptions = followingItems.Where(x => x["mvSubscriptionUrl"] != null).ToList()
                    .ConvertAll(x => new Subscription(x));
            }
        }

        /// <summary>
        /// Recursive: each call wraps the first leaf and a literal {0} in an Or element, then
        /// formats that into the query. The last leaf fills the final {0}. For ids 5 and 7 this
        /// gives &lt;Or&gt;leaf5 leaf7&lt;/Or&gt;. ops must hold at least one entry.
        /// </summary>
        static string BuildQuery(IList<string> ops, string relOp, string query, string leaf)
        {
            if (ops.Count == 1)
                return string.Format(query, string.Format(leaf, ops[0]));

            return BuildQuery(ops.Skip(1).ToList(), relOp, string.Format(query, (string.Format("<{0}>{1}{{0}}</{0}>", relOp, string.Format(leaf, ops[0])))), leaf);
        }
    }
}
