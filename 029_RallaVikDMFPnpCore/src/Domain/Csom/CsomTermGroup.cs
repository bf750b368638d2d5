/*
 * Holds a term group's name and its term sets, indexed by the term sets' NameHashCode. Callers
 * fill the index through AddTermSet or AddTermSets, then check provisioning term sets against it
 * with IsMissingAnyTermSet or ContainsTermSet before fetching one with GetTermSet.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.SharePoint.Client.Taxonomy;
using RallaVik.DMF.PnpCore.Domain.PnP;
using TermSet = RallaVik.DMF.PnpCore.Domain.PnP.TermSet;
using TermGroup = Microsoft.SharePoint.Client.Taxonomy.TermGroup;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomTermGroup
    {
        public string Name { get; private set; }
        /// <summary>
        /// Null-safe, unlike the term set keys: the parameterless constructor leaves Name null, so
        /// this returns null.
        /// </summary>
        public string NameHashCode => Name?.ToUpper();

        /// <summary>
        /// The first term set added under a key wins, and later ones with the same key are ignored.
        /// </summary>
        private Dictionary<string, CsomTermSet> TermSetHashByName { get; set; } = new Dictionary<string, CsomTermSet>();

        public List<CsomTermSet> GetTermSets()
        {
            return TermSetHashByName.Values.ToList();
        }

        public CsomTermGroup()
        {
        }

        public CsomTermGroup(TermGroup termGroup)
        {
            this.Name = termGroup.Name;
        }

        /// <summary>
        /// Returns true at the first term set whose NameHashCode is absent; an empty input list
        /// returns false.
        /// </summary>
        public bool IsMissingAnyTermSet(List<SiteColumnTermSet> pnpSiteColumnTermSets)
        {
            foreach (var pnpSiteColumnTermSet in pnpSiteColumnTermSets)
            {
                if (!TermSetHashByName.ContainsKey(pnpSiteColumnTermSet.NameHashCode))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Follows the same rule as the overload above, for provisioning TermSet items.
        /// </summary>
        public bool IsMissingAnyTermSet(List<TermSet> pnpTermSets)
        {
            foreach (var pnpSiteColumnTermSet in pnpTermSets)
            {
                if (!TermSetHashByName.ContainsKey(pnpSiteColumnTermSet.NameHashCode))
                {
                    return true;
                }
            }

            return false;
        }

        public void AddTermSet(CsomTermSet termSet)
        {
            // CsomTermSet keys are upper-cased names, so adding "Colors" and then "COLORS" keeps
            // only the first one.
            if (!TermSetHashByName.ContainsKey(termSet.NameHashCode))
            {
                TermSetHashByName.Add(termSet.NameHashCode, termSet);
            }
        }

        public void AddTermSets(List<CsomTermSet> termSets)
        {
            foreach (var termSet in termSets)
            {
                AddTermSet(termSet);
            }
        }

        public bool ContainsTermSet(SiteColumnTermSet siteColumnTermSet)
        {
            return TermSetHashByName.ContainsKey(siteColumnTermSet.NameHashCode);
        }

        public bool ContainsTermSet(TermSet termSet)
        {
            return TermSetHashByName.ContainsKey(termSet.NameHashCode);
        }

        public CsomTermSet GetTermSet(SiteColumnTermSet siteColumnTermSet)
        {
            // The dictionary indexer throws KeyNotFoundException when the term set is absent, so
            // check ContainsTermSet first.
            return TermSetHashByName[siteColumnTermSet.NameHashCode];
        }
    }
}
