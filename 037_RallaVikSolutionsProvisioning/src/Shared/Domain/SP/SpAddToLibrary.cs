/*
 * Add-to-library operation built from an ISpAddToList. It copies the package key, option key and
 * URL into SpObject, in that order, under OperationType.AddToLibrary.
 */
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Shared.Domain.Catalogue;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpAddToLibrary : SpObject {
        public SpAddToLibrary(ISpAddToList addToList) : base(OperationType.AddToLibrary, addToList.PackageKey, addToList.OptionKey, addToList.Url) { }
    }
}
