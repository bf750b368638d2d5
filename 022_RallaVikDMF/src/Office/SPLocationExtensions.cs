using DMFUtilities;
using RallaVik.DMF.Extensibility;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// The configured server of a SharePoint location (a metadata provider may hand back a location of its own).
    /// </summary>
    internal static class SPLocationExtensions
    {
        internal static Server GetServer(this ISPLocation location)
        {
            return location.Server as Server ?? ServerCollection.Current[location.WebUrl.GetPathAuthority()];
        }
    }
}
