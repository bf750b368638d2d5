/*
 * Holds the keys, URL, title, optional description and language ID that OperationHelper.CreateSite
 * reads, after checking LanguageId is within 1024 to 10266.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class Site : ISpSite
    {
        public string Url { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public uint LanguageId { get; set; }

        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
    }
}
