/*
 * Pairs a library view name with an overwrite flag.
 */
namespace RallaVik.DMF.CommandExtensions.NewLibrary.ViewModel
{
    public class LibraryViewOption
    {
        public string ViewName { get; set; }
        public bool Overwrite { get; set; }
    }
}
