/*
 * COM-visible name and value pair, one entry in a document set's column values.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("D5D162D9-E78B-4424-836D-16CD7F720977")]
    [ComVisible(true)]
    public interface IDocumentSet_ColumnValue
    {
        string Name { get; set; }
        string Value { get; set; }
    }
}
