/*
 * Stores a term set name, fixed after construction, with an upper-cased key derived on each read.
 */
namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    public class SiteColumn_TermSet
    {
        public string Name { get; private set; }

        public string Name_HashCode
        {
            // Uses the current culture's casing, so "Region" gives "REGION"; a null name throws
            // NullReferenceException.
            get { return Name.ToUpper(); }
        }

        public SiteColumn_TermSet(string name)
        {
            Name = name;
        }
    }
}
