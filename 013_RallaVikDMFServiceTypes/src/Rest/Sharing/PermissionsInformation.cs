/*
 * Sharing permission information that holds the list of sharing links.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    using Newtonsoft.Json;

    public class PermissionsInformation : RestObject
    {
        public LinkInfoCollection links { get; set; }
    }
}
