/*
 * Add-to-site operation: copies the keys and URL from an ISpAddToSite, is tagged
 * OperationType.AddToSite, and adds no fields of its own.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpAddToSite : SpObject {
        public SpAddToSite(ISpAddToSite addToSite) : base(Catalogue.OperationType.AddToSite, addToSite.PackageKey, addToSite.OptionKey, addToSite.Url) { }
    }
}
