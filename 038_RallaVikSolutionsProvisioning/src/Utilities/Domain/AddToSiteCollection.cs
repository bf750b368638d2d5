/*
 * Holds the keys, URL and repair flag that OperationHelper.AddToSiteCollection passes to the
 * client; Repair is false when no REPAIR argument is given.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class AddToSiteCollection : ISpAddToSiteCollection
    {
        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
        public string Url { get; set; }
        public bool Repair { get; set; }
    }
}
