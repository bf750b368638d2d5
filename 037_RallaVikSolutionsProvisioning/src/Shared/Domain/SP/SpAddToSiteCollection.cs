/*
 * Add-to-site-collection operation tagged AddToSiteCollection. Besides the shared keys and URL, it
 * carries the Repair flag copied from the request at construction.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpAddToSiteCollection : SpObject {
        public bool Repair { get; set; }
        public SpAddToSiteCollection(ISpAddToSiteCollection addToSiteCollection) : base(Catalogue.OperationType.AddToSiteCollection, addToSiteCollection.PackageKey, addToSiteCollection.OptionKey, addToSiteCollection.Url) {
            Repair = addToSiteCollection.Repair;
        }
    }
}
