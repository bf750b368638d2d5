/*
 * Pairs a folder structure's internal name with its display label.
 */
namespace RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel
{
    public class FolderStructureOption
    {
        public string Name { get; set; }
        public string Label { get; set; }
    }
}
