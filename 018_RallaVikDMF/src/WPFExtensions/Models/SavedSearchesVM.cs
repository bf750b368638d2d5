namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>Group of the user's saved searches (SavedSearchVM children).</summary>
    public class SavedSearchesVM : TreeItemVM
    {
        public override string WebUrl => string.Empty;
        public override string WebAppUrl => string.Empty;
    }
}
