namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>Root of the search tree: the saved searches group and the recent searches.</summary>
    public class SearchRootVM : TreeItemVM
    {
        public override string WebUrl => string.Empty;
        public override string WebAppUrl => string.Empty;
    }
}
