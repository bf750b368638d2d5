/*
 * Holds the WPF pack URI base path for the tree view's embedded images.
 */
namespace RallaVik.DMF.WPFExtensions.TreeView
{
    internal static class IconPaths
    {
        public const string TreeImagesDirectory = "pack://application:,,,/RallaVik.DMF.WPFExtensions;component/TreeView/Images";
    }
}
