/*
 * Chooses whether an in-place search covers only the current location or the whole tenant.
 */
using RallaVik.DMF.WPFExtensions.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;


namespace RallaVik.DMF.WPFExtensions.Controls.InPlaceSearch
{
    public enum SearchScope
    {
        CurrentLocation,
        Tenant
    }
}
