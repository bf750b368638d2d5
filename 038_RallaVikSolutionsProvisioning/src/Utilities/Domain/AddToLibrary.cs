/*
 * Holds the option key, package key and URL that OperationHelper.AddToLibrary passes to the
 * client's AddToList call.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class AddToLibrary : ISpAddToList
    {
        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
        public string Url { get; set; }
    }
}
