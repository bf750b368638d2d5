/*
 * Snapshot of a taxonomy term set's name and whether it is open for term creation.
 */
using Microsoft.SharePoint.Client.Taxonomy;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomTermSet
    {
        public string Name { get; private set; }
        /// <summary>
        /// This upper-cased name is the key CsomTermGroup indexes by; Name must be non-null.
        /// </summary>
        public string NameHashCode => Name.ToUpper();

        public bool IsOpenForTermCreation { get; private set; }
        
        public CsomTermSet(TermSet termSet)
        {
            Name = termSet.Name;
            IsOpenForTermCreation = termSet.IsOpenForTermCreation;
        }
    }
}
