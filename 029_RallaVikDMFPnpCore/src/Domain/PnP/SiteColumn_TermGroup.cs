/*
 * Holds one term group by name. Its term sets are kept in a dictionary keyed by upper-cased set
 * name, so lookups ignore case. Sets can be added singly or from a list, and are read back as a
 * new list.
 */
using System.Collections.Generic;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    public class SiteColumn_TermGroup
    {
        //
        //
        // Property definitions
        // 
        //
        public bool IsSiteCollection_TermGroup { get; private set; }

        public string Name { get; private set; }

        public string Name_HashCode
        {
            get { return Name.ToUpper(); }
        }

        //
        //
        // Method definitions
        //
        //
        public List<SiteColumn_TermSet> Get_TermSets()
        {
            return TermSet_Hash_ByName.Values.ToList();
        }

        Dictionary<string, SiteColumn_TermSet> TermSet_Hash_ByName { get; set; } =
            new Dictionary<string, SiteColumn_TermSet>();

        //
        //
        // Constructors
        // 
        //
        public SiteColumn_TermGroup(string name, bool isSiteCollection_TermGroup)
        {
            IsSiteCollection_TermGroup = isSiteCollection_TermGroup;
            Name = name;
        }

        public bool Contains_TermSet(string termSetName)
        {
            // Upper-cases the given name to match how Add_TermSet stores its keys; a null name
            // throws.
            return TermSet_Hash_ByName.ContainsKey(termSetName.ToUpper());
        }

        public void Add_TermSet(SiteColumn_TermSet termSet)
        {
            // The first term set added under a name wins. A later set whose name differs only in
            // case, e.g. "Docs" after "DOCS", is ignored without error.
            if (TermSet_Hash_ByName.ContainsKey(termSet.Name_HashCode) == false)
            {
                TermSet_Hash_ByName.Add(termSet.Name_HashCode, termSet);
            }
        }

        public void Add_TermSets(List<SiteColumn_TermSet> termSets)
        {
            foreach (SiteColumn_TermSet termSet in termSets)
            {
                Add_TermSet(termSet);
            }
        }
    }
}
