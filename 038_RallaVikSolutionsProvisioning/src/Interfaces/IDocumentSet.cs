/*
 * COM-visible description of a document set to create at Url. It carries the option and package
 * keys, a name, a parent content type ID, column values to set and the package components.
 */
using RallaVik.Solutions.Provisioning.Interfaces;
using System;
using System.Runtime.InteropServices;

namespace RallaVik.Solutions.Provisioning.Interfaces
{
    [Guid("8CD532DE-5AC0-47B8-975C-E148ECAB7905")]
    [ComVisible(true)]
    public interface IDocumentSet
    {
        string OptionKey { get; set; }
        string PackageKey { get; set; }
        string Url { get; set; }
        string Name { get; set; }
        string ParentContentTypeId { get; set; }

        IDocumentSet_ColumnValue[] ColumnValues { get; set; }
        IPackageComponent[] Components { get; set; }
    }
}
