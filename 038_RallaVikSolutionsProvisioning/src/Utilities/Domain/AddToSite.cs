/*
 * Holds the option key, package key and URL that OperationHelper.AddToSite passes to the client's
 * AddToSite call.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class AddToSite : ISpAddToSite
    {
        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
        public string Url { get; set; }
    }
}
