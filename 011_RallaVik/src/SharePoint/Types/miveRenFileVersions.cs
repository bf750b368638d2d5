/*
 * Collects the versions of one file parsed from a SharePoint versions results document, together
 * with the culture used to read version numbers. Each constructor reparses its input, tries to
 * read the versioning flag and list id, then passes every result element to addFileVersion, which
 * also records the version marked latest. ToOrderedList sorts newest first by splitting each
 * number into major and minor parts and flags the first whole-numbered version as the latest
 * major. When culture-based parsing fails, it falls back to a separator guessed from the data.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace RallaVik.SharePoint.Types
{
    public class miveRenFileVersions : IEnumerable
    {
        /// <summary>
        /// Versions in the order the results listed them; ToList returns this same instance, so
        /// callers' changes affect the collection.
        /// </summary>
        private readonly List<miveRenFileVersion> List = new List<miveRenFileVersion>();
        /// <summary>
        /// Supplies the decimal separator that splits version numbers; when null, ToOrderedList
        /// uses the current thread's number format.
        /// </summary>
        private CultureInfo siteCulture;

        [Obsolete(
            "This is not set for SharePoint Online servers. Please use a list object for determining if versioning is enabled for a location.")]
        public readonly bool versioningEnabled;

        [Obsolete("This is not set for SharePoint Online servers. Please use a list object to get the list id.")]
        public readonly Guid listID;

        /// <summary>
        /// Set by addFileVersion; stays null if no result carries the '@' marker.
        /// </summary>
        private miveRenFileVersion _LatestVersion;

        public List<miveRenFileVersion> ToList()
        {
            return List;
        }

        public List<miveRenFileVersion> ToOrderedList()
        {
            List<miveRenFileVersion> sortedList = null;

            try
            {
                // Sorts by the integer before the decimal separator, then by the part after it,
                // both descending. With '.', the numbers '2.0', '1.2' and '1.10' order as 2.0,
                // 1.10, 1.2, because 10 > 2. A number lacking the separator makes IndexOf return
                // -1 and Substring throw, which sends control to the catch block.
                sortedList =
                    (siteCulture == null
                        ? List.OrderByDescending(a => int.Parse(
                                    a.Number.Substring(0,
                                        a.Number.IndexOf(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)),
                                    NumberFormatInfo.CurrentInfo))
                            .ThenByDescending(d =>
                                double.Parse(d.Number.Substring(d.Number.IndexOf(NumberFormatInfo.CurrentInfo
                                    .NumberDecimalSeparator) + 1), NumberFormatInfo.CurrentInfo))
                        : List.OrderByDescending(a =>
                                int.Parse(a.Number.Substring(0, a.Number.IndexOf(siteCulture.NumberFormat.NumberDecimalSeparator)),
                                    siteCulture.NumberFormat))
                            .ThenByDescending(d => double.Parse(
                                d.Number.Substring(d.Number.IndexOf(siteCulture.NumberFormat.NumberDecimalSeparator) + 1),
                                siteCulture.NumberFormat))).ToList();

                // Find out what the latest major version is by iterating through the list and finding the first version with a .0
                foreach (miveRenFileVersion item in sortedList)
                {
                    // A version counts as major when it has no fractional part, for example 3.0 -
                    // floor(3.0) = 0. The first such version in the sorted list is the newest
                    // major, and the loop stops there.
                    if (siteCulture == null)
                    {
                        if (decimal.Parse(item.Number, NumberFormatInfo.CurrentInfo) -
                            Math.Floor(decimal.Parse(item.Number, NumberFormatInfo.CurrentInfo)) == 0)
                        {
                            item.IsLatestMajorVersion = true;
                            break;
                        }
                    }
                    else
                    {
                        if (decimal.Parse(item.Number, siteCulture.NumberFormat) -
                            Math.Floor(decimal.Parse(item.Number, siteCulture.NumberFormat)) == 0)
                        {
                            item.IsLatestMajorVersion = true;
                            break;
                        }
                    }
                }
            }
            catch
            {
                // The separator is guessed from the first stored version by scanning from its
                // right end for the first non-digit, which is ',' for '4,2'. Each number is then
                // split at its last occurrence of that character. With an empty list, or no
                // non-digit in the first number, sortedList stays null and null is returned.
                // Exceptions thrown here reach the caller.
                if (List.Count > 0)
                {
                    // Find out what the delimiter is. Assume it is the first non-numeric value starting from the right
                    string number = List[0].Number;
                    for (int i = number.Length - 1; i >= 0; i--)
                    {
                        if (!int.TryParse(number[i].ToString(), out _))
                        {
                            char separator = number[i];

                            sortedList =
                                (siteCulture == null
                                    ? List.OrderByDescending(a => int.Parse(
                                                a.Number.Substring(0,
                                                    a.Number.LastIndexOf(separator)),
                                                NumberFormatInfo.CurrentInfo))
                                        .ThenByDescending(d =>
                                            double.Parse(d.Number.Substring(d.Number.LastIndexOf(separator) + 1),
                                                NumberFormatInfo.CurrentInfo))
                                    : List.OrderByDescending(a =>
                                            int.Parse(a.Number.Substring(0,
                                                    a.Number.LastIndexOf(separator)),
                                                siteCulture.NumberFormat))
                                        .ThenByDescending(d => double.Parse(
                                            d.Number.Substring(d.Number.LastIndexOf(number[i]) + 1),
                                            siteCulture.NumberFormat))).ToList();

                            // Find out what the latest major version is by iterating through the list and finding the first version with a .0
                            foreach (miveRenFileVersion item in sortedList)
                            {
                                // In this path a major version is one whose part after the
                                // separator converts to zero, so '5,0' is flagged.
                                if (Convert.ToInt32(item.Number.Substring(item.Number.LastIndexOf(number[i]) + 1)) == 0)
                                {
                                    item.IsLatestMajorVersion = true;
                                    break;
                                }
                            }

                            break;
                        }
                    }
                }
            }

            return sortedList;
        }

        /// <summary>
        /// Linear search comparing exact strings against Number, which already has any '@' removed;
        /// returns null when nothing matches.
        /// </summary>
        public miveRenFileVersion this[string versionNumber]
        {
            get
            {
                foreach (miveRenFileVersion item in this)
                {
                    if (item.Number == versionNumber)
                    {
                        return item;
                    }
                }

                return null;
            }
        }

        public int Count => List.Count;

        public CultureInfo CultureInfo => siteCulture;

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }

        public miveRenFileVersion LatestVersion => _LatestVersion;

        /// <summary>
        /// Reloads the node's outer XML into a private document so the XPath queries can start at
        /// its root, with the ns prefix bound to the SharePoint SOAP namespace.
        /// </summary>
        public miveRenFileVersions(XmlNode Xmlnode, CultureInfo siteCulture)
        {
            this.siteCulture = siteCulture;
            XmlDocument dom = new XmlDocument();
            dom.LoadXml(Xmlnode.OuterXml);
            XmlNamespaceManager ns = new XmlNamespaceManager(dom.NameTable);
            ns.AddNamespace("ns", @"http://schemas.microsoft.com/sharepoint/soap/");
            // Any failure in this block, such as a missing node or an unparsable value, sets
            // versioningEnabled to true, even if it had already been parsed as false. listID stays
            // Guid.Empty when it isn't reached.
            try
            {
                string strEnabled = dom.SelectSingleNode(@"/ns:results/ns:versioning/@enabled", ns).Value;
                versioningEnabled = Convert.ToInt32(strEnabled) > 0;
                string listGuid = dom.SelectSingleNode(@"/ns:results/ns:list/@id", ns).Value;
                listID = new Guid(listGuid);
            }
            catch (Exception)
            {
                // Issue with determining if versioning is enabled where versions are from child site. Some other server-related issues too.
                versioningEnabled = true;
            }

            XmlNodeList nodes = dom.SelectNodes(@"/ns:results/ns:result", ns);
            if (nodes != null)
            {
                foreach (XmlNode childnode in nodes)
                {
                    addFileVersion(childnode);
                }
            }
        }

        public miveRenFileVersions(XElement Xmlnode, CultureInfo siteCulture)
        {
            this.siteCulture = siteCulture;
            // Drops the default SOAP namespace declaration from the text so the unqualified
            // element names used below match.
            XDocument dom = XDocument.Parse(Xmlnode.ToString().Replace(@"xmlns=""http://schemas.microsoft.com/sharepoint/soap/""", ""));
            try
            {
                // Without a results root the flags can't be read, so versioning is assumed enabled
                // and listID stays Guid.Empty.
                if (dom.Element("results") == null)
                {
                    versioningEnabled = true;
                }
                else
                {
                    string strEnabled = dom.Element("results").Element("versioning").Attributes("enabled").Select(p => p)
                        .FirstOrDefault().Value;
                    versioningEnabled = Convert.ToInt32(strEnabled) > 0;
                    string listGuid = dom.Element("results").Elements("list").Select(p => p).Attributes("id").FirstOrDefault().Value;
                    listID = new Guid(listGuid);
                }
            }
            catch (Exception)
            {
                // Issue with determining if versioning is enabled where versions are from child site. Some other server-related issues too.
                versioningEnabled = true;
            }

            // Descendants finds result elements at any depth, whereas the XmlNode constructor only
            // takes direct children of results. Each element is reparsed into an XmlDocument
            // because miveRenFileVersion reads XmlNode attributes.
            foreach (XElement element in dom.Descendants("result"))
            {
                XmlDocument xmldom = new XmlDocument();
                xmldom.LoadXml(element.ToString());
                addFileVersion(xmldom.DocumentElement);
            }
        }

        /// <summary>
        /// Reverses the order of the list. Useful in getting the latest minor version.
        /// </summary>
        public void ReverseOrder()
        {
            // Works in place, so it also changes the order ToList returns and the order the
            // indexer searches.
            List.Reverse();
        }

        private void addFileVersion(XmlNode node)
        {
            // If several results carry the '@' marker, the last one added becomes LatestVersion.
            miveRenFileVersion fileVersion = new miveRenFileVersion(node);
            if (fileVersion.IsLatestVersion)
            {
                _LatestVersion = fileVersion;
            }

            List.Add(fileVersion);
        }
    }
}
