namespace RallaVik.DMF.WPFExtensions.Models
{
    /// <summary>
    /// Placeholder child: gives a node its expander until the real children are loaded.
    /// </summary>
    public class DummyVM : TreeItemVM
    {
        public override bool HasChildren => false;
    }
}
