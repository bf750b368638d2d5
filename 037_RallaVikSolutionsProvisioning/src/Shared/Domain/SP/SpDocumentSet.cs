/*
 * Create-document-set operation built from an IDocumentSet and tagged CreateDocumentSet; it copies
 * the name, parent content type ID, column values and components.
 */
using RallaVik.Solutions.Provisioning.Interfaces;

namespace RallaVik.Solutions.Provisioning.Shared.Domain.SP { 
    public class SpDocumentSet : SpObject {
        public string Name { get; set; }
        public string ParentContentTypeId { get; set; }
        public IDocumentSet_ColumnValue[] ColumnValues { get; set; }
        public IPackageComponent[] Components { get; set; }

        public SpDocumentSet(IDocumentSet documentSet) : base(Catalogue.OperationType.CreateDocumentSet, documentSet.PackageKey, documentSet.OptionKey, documentSet.Url) {
            Name = documentSet.Name;
            ParentContentTypeId = documentSet.ParentContentTypeId;
            // Null arrays become empty ones, so consumers can iterate ColumnValues and Components
            // without null checks. Non-null arrays are shared with the source, not copied.
            ColumnValues = documentSet.ColumnValues ?? new IDocumentSet_ColumnValue[0];
            Components = documentSet.Components ?? new IPackageComponent[0];
        }
    }
}
