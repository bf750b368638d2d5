/*
 * Carries only a list item's integer Id.
 */
namespace RallaVik.DMF.CommandExtensions.Models
{
    public class ListItem
    {
        public int Id { get; set; }
    }
}
