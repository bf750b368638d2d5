namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>A recently used location as the recents tree shows it.</summary>
    public class RecentTreeItemVM : TreeItemVM
    {
        public override bool SupportsNavigation => true;
    }
}
