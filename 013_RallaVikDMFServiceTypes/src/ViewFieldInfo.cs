/*
 * One view column: display name, internal name and whether it is selected.
 */
namespace RallaVik.DMF.ServiceTypes
{
    public class ViewFieldInfo
    {
        public string DisplayName { get; set; }
        public string InternalName { get; set; }
        public bool IsSelected { get; set; }
    }
}
