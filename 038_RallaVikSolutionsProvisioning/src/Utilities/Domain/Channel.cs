/*
 * Holds the keys, URL, display name and optional description that OperationHelper.CreateChannel
 * fills in and passes to the client.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class Channel : ITmChannel
    {
        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
        public string Url { get; set; }

        public string DisplayName { get; set; }
        public string Description { get; set; }
    }
}
