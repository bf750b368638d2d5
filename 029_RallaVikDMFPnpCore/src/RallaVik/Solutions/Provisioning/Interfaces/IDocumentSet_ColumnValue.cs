/*
 * COM-visible contract pairing a column Name with its Value, both read-write strings.
 */
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [ComVisible(true)]
    [Guid("D5D162D9-E78B-4424-836D-16CD7F720977")]
    public interface IDocumentSet_ColumnValue
    {
        string Name { get; set; }
        string Value { get;  set; }
    }
}
