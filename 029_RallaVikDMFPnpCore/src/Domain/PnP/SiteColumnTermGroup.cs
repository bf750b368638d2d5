/*
 * Term group used for site columns: its name, whether it is site-collection scoped, and its term
 * sets keyed by their upper-cased names. Adding and lookup both go through that upper-cased key,
 * so term set names are matched case-insensitively.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Domain.PnP {
    public class SiteColumnTermGroup {
        //#################### Public Proeprties ####################
        public bool IsSiteCollectionTermGroup { get; private set; }

        public string Name { get; private set; }

        public string NameHashCode { get { return Name.ToUpper(); } }

        //#################### Private Proeprties ####################
        private Dictionary<string, SiteColumnTermSet> TermSetHashByName { get; set; } = new Dictionary<string, SiteColumnTermSet>();

        //#################### Constructor ####################
        public SiteColumnTermGroup(string name, bool isSiteCollection_TermGroup) {
            IsSiteCollectionTermGroup = isSiteCollection_TermGroup;
            Name = name;
        }

        public List<SiteColumnTermSet> GetTermSets() { return TermSetHashByName.Values.ToList(); }

        /// <summary>
        /// The query is upper-cased to match the keys AddTermSet stores; a null name throws.
        /// </summary>
        public bool ContainsTermSet(string termSetName) { return TermSetHashByName.ContainsKey(termSetName.ToUpper()); }

        public void AddTermSet(SiteColumnTermSet termSet) {
            // A set whose upper-cased name is already present is dropped silently, so the first
            // one wins: adding "Colors" then "COLORS" keeps "Colors".
            if (!TermSetHashByName.ContainsKey(termSet.NameHashCode)) {
                TermSetHashByName.Add(termSet.NameHashCode, termSet);
            }
        }

        public void AddTermSets(List<SiteColumnTermSet> termSets) {
            foreach (SiteColumnTermSet termSet in termSets) {
                AddTermSet(termSet);
            }
        }
    }
}
