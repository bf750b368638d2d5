/*
 * Builds the display text for one sharing link. The constructor derives a short description, a
 * full description and an expiration label once, then exposes them as read-only properties.
 * Describe picks a permission phrase and fills it with an audience phrase from DescribeAudience,
 * which hands off to the organization or member-name helpers. All wording is resource text fetched
 * by key, so it depends on Application.Current holding each key.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Windows.Sharing
{
    public class SharingLinkRow
    {
        #region Constructors

        public SharingLinkRow(SharingLink link, string tenantDisplayName)
        {
            Link = link;
            Url = link.Url;
            // The short form lists at most MaxVisibleMemberNames names. The full form passes
            // int.MaxValue, so the "and more" branch in DescribeMembers is never taken for it.
            Description = Describe(link, tenantDisplayName, MaxVisibleMemberNames);
            FullDescription = Describe(link, tenantDisplayName, int.MaxValue);
            Expiration = DescribeExpiration(link.Expiration);
        }

        #endregion

        #region Properties

        public SharingLink Link { get; }
        public string Url { get; }
        public string Description { get; }
        public string FullDescription { get; }
        public string Expiration { get; }
        /// <summary>
        /// This is true only when DescribeExpiration parsed a real date; otherwise the label is the
        /// empty string.
        /// </summary>
        public bool HasExpiration => !string.IsNullOrEmpty(Expiration);

        #endregion

        #region Methods

        private static string Describe(SharingLink link, string tenantDisplayName, int maxMemberNames)
        {
            var audience = DescribeAudience(link, tenantDisplayName, maxMemberNames);
            if (link.BlocksDownload)
            {
                return string.Format(GetString("_DMF_SharingLinkCanViewNoDownload"), audience);
            }
            // The order of checks decides the wording. A link that blocks download reads as
            // view-only even if it is an edit link. Edit wins over review.
            if (link.IsEditLink || link.LinkKind == SharingLinkKind.OrganizationEdit || link.LinkKind == SharingLinkKind.AnonymousEdit)
            {
                return string.Format(GetString("_DMF_SharingLinkCanEdit"), audience);
            }
            if (link.IsReviewLink)
            {
                return string.Format(GetString("_DMF_SharingLinkCanReview"), audience);
            }
            return string.Format(GetString("_DMF_SharingLinkCanView"), audience);
        }

        private static string DescribeAudience(SharingLink link, string tenantDisplayName, int maxMemberNames)
        {
            switch (link.LinkKind)
            {
                case SharingLinkKind.Direct:
                    return GetString("_DMF_PeopleWithExistingAccess");
                case SharingLinkKind.OrganizationView:
                case SharingLinkKind.OrganizationEdit:
                    return DescribeOrganization(tenantDisplayName);
                case SharingLinkKind.AnonymousView:
                case SharingLinkKind.AnonymousEdit:
                    return GetString("_DMF_AnyoneWithTheLinkFull");
                // For kinds not listed above, the flags decide. Anonymous access wins over
                // restricted membership, and the organization phrase is the last fallback.
                default:
                    if (link.AllowsAnonymousAccess)
                    {
                        return GetString("_DMF_AnyoneWithTheLinkFull");
                    }
                    if (link.RestrictedShareMembership)
                    {
                        // A null member list is treated as empty, which yields the generic
                        // "specific people" text.
                        return DescribeMembers(link.MemberNames ?? new List<string>(), maxMemberNames);
                    }
                    return DescribeOrganization(tenantDisplayName);
            }
        }

        private static string DescribeOrganization(string tenantDisplayName)
        {
            if (!string.IsNullOrWhiteSpace(tenantDisplayName))
            {
                return string.Format(GetString("_DMF_PeopleIn"), tenantDisplayName);
            }
            return GetString("_DMF_PeopleInYourOrganization");
        }

        private static string DescribeMembers(IList<string> memberNames, int maxMemberNames)
        {
            if (memberNames.Count == 0)
            {
                return GetString("_DMF_SpecificPeople");
            }
            if (memberNames.Count <= maxMemberNames)
            {
                return string.Join(", ", memberNames);
            }
            // For example, five names with a limit of three join the first three and pass 2 as the
            // remaining count.
            return string.Format(
                GetString("_DMF_SharingLinkAndMore"),
                string.Join(", ", memberNames.Take(maxMemberNames)),
                memberNames.Count - maxMemberNames);
        }

        private static string DescribeExpiration(string expiration)
        {
            // The value is parsed with the invariant culture and read as UTC, so a string without
            // an offset is not shifted by the local zone. Null or unparsable input gives no label.
            if (!DateTime.TryParse(expiration, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out var utc))
            {
                return string.Empty;
            }
            // A parsed year of 1 or earlier, such as DateTime.MinValue, counts as no expiration.
            if (utc.Year <= 1)
            {
                return string.Empty;
            }
            // The UTC value is shown as a local short date in the current culture.
            return string.Format(GetString("_DMF_SharingLinkExpires"), utc.ToLocalTime().ToShortDateString());
        }

        private static string GetString(string key)
        {
            return Application.Current.Resources[key].ToString();
        }

        #endregion

        #region Constants and Fields

        /// <summary>
        /// This limit applies only to the short Description.
        /// </summary>
        private const int MaxVisibleMemberNames = 3;

        #endregion
    }
}
