/*
 * Plain data for one sharing link: URL, identifiers, kind, permission flags, expiration text and
 * member names.
 */
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.ServiceTypes
{
    public class SharingLink
    {
        public string Url { get; set; }
        public string ShareId { get; set; }
        public int LinkKind { get; set; }
        public bool IsEditLink { get; set; }
        public bool IsReviewLink { get; set; }
        public bool BlocksDownload { get; set; }
        public bool AllowsAnonymousAccess { get; set; }
        public bool RestrictedShareMembership { get; set; }
        public string Expiration { get; set; }
        /// <summary>
        /// Starts as an empty list, so names can be added without a null check.
        /// </summary>
        public List<String> MemberNames { get; set; } = new List<string>();
    }
}
