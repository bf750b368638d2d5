using RallaVik.DMF.WPFExtensions.Search;

namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>A search the user saved under a name; selecting it runs the search.</summary>
    public class SavedSearchVM : SearchVM
    {
        public SavedSearchVM()
        {
        }

        public SavedSearchVM(SearchMask mask, string name) : base(mask, name)
        {
        }
    }
}
