/*
 * Site creation operation built from an ISpSite and tagged OperationType.CreateSite; it copies the
 * title, description and unsigned LanguageId alongside the shared keys and URL.
 */
using RallaVik.Solutions.Provisioning.Interfaces;
namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpSite : SpObject {
        public string Title { get; set; }
        public string Description { get; set; }
        public uint LanguageId { get; set; }

        public SpSite(ISpSite site) : base(Catalogue.OperationType.CreateSite, site.PackageKey, site.OptionKey, site.Url) {
            Description = site.Description;
            LanguageId = site.LanguageId;
            Title = site.Title;
        }
    }
}
