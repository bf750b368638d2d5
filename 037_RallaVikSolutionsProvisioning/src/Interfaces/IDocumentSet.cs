/*
 * Contract for a document set request: package and option keys, target URL, name, parent content
 * type ID, column values and components. SpDocumentSet copies each of these into an operation
 * object.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces {
    [Guid("8CD532DE-5AC0-47B8-975C-E148ECAB7905")]
    public interface IDocumentSet {
        string OptionKey { get; set; }
        string PackageKey { get; set; }
        string Url { get; set; }
        string Name { get; set; }
        string ParentContentTypeId { get; set; }
        IDocumentSet_ColumnValue[] ColumnValues { get; set; }
        IPackageComponent[] Components { get; set; }
    }
}
