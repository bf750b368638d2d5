/*
 * Library creation operation built from an ISpList and tagged OperationType.CreateLibrary; it
 * carries the list name and description beside the shared keys and URL.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpList : SpObject {
        public string Name { get; set; }
        public string Description { get; set; }
        public SpList(ISpList list) : base(Catalogue.OperationType.CreateLibrary, list.PackageKey, list.OptionKey, list.Url) {
            Name = list.Name;
            Description = list.Description;
        }
    }
}
