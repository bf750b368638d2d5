/*
 * Pairs a content type with the field values held for it, both read-only over COM.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    [ComVisible(true)]
    [Guid("E2B138BB-E8C8-498D-B74B-22BD5D03B0DA")]
    public interface IMetadata
    {
        ISPContentType ContentType { get; }
        IEnumerable<IFieldValue> FieldValues { get; }
    }
}
