/*
 * Represents one version of a file, built either from a result XML node or from the same values
 * passed as strings. Both constructors strip an '@' marker from the version number and flag that
 * version as the latest. They prefer the raw creation date and the creator's display name when
 * present, and parse the size as an integer.
 */
using System;
using System.Xml;
using RallaVik.SharePoint.Types.Utilities;

namespace RallaVik.SharePoint.Types
{
    public class miveRenFileVersion
    {
        public miveRenFileVersion(XmlNode node)
        {
            Number = node.Attributes["version"].Value;
            // An '@' anywhere in the number marks the current version; Trim only removes it from
            // the ends, so '@3.0' becomes '3.0'.
            if (Number.Contains("@"))
            {
                IsLatestVersion = true;
                Number = Number.Trim('@');
            }

            Uri = new Uri(node.Attributes["url"].Value);
            // If the chosen date text isn't valid ISO 8601, Created keeps the default DateTime
            // value and construction still succeeds.
            if (DateTimeUtility.TryParseISO8601String(node.Attributes["createdRaw"] != null
                ? node.Attributes["createdRaw"].Value
                : node.Attributes["created"].Value, out DateTime created))
            {
                Created = created;
            }
            CreatedBy = node.Attributes["createdByName"] != null
                ? node.Attributes["createdByName"].Value
                : node.Attributes["createdBy"].Value;
            Size = Convert.ToInt32(node.Attributes["size"].Value);
            Comments = node.Attributes["comments"].Value;
        }

        public miveRenFileVersion(string versionNumber, string url, string createdRaw, string created, string createdByName,
            string createdBy, string comments, string size, bool isLatest)
        {
            Number = versionNumber;
            IsLatestVersion = isLatest;
            if (Number.Contains("@"))
            {
                IsLatestVersion = true;
                Number = Number.Trim('@');
            }

            Uri = new Uri(url);
            if (DateTimeUtility.TryParseISO8601String(
                !string.IsNullOrEmpty(createdRaw) ? createdRaw : created, out DateTime created1))
            {
                Created = created1;
            }
            // Unlike the XML constructor, an empty createdByName is kept here; only a null one
            // falls back to createdBy.
            CreatedBy = createdByName ?? createdBy;
            Size = Convert.ToInt32(size);
            Comments = comments;
        }

        public bool IsLatestVersion { get; }
        public bool IsLatestMajorVersion { get; set; }
        public string Number { get; set; }
        public Uri Uri { get; set; }
        public DateTime Created { get; set; }
        public string CreatedBy { get; set; }
        public string Comments { get; set; }
        public int Size { get; set; }
    }
}
