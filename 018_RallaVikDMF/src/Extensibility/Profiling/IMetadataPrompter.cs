/*
 * Declares the read-only COM-visible state of a metadata prompt. It covers source and destination
 * servers, the target list and item, the offered content types and their order, field values and
 * pending uploads. It links to IPropertyDiscovery and carries flags for cancelled, first item, new
 * item and lite mode.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    [ComVisible(true)]
    [Guid("07F31236-FA41-4D96-8AFC-36E7A1B2F0F4")]
    public interface IMetadataPrompter
    {
        bool Cancelled { get; }
        IList<string> ContentTypeOrder { get; }
        IEnumerable<IFieldValue> FieldValues { get; }
        string FileName { get; set; }
        bool IsDMFLite { get; }
        IDictionary<string, string> Values { get; }
        IServer DestinationServer { get; }
        ISPList List { get; }
        IEnumerable<IFileUpload> PendingItems { get; }
        IPropertyDiscovery PropertyDiscovery { get; }
        IServer SourceServer { get; }
        ISPListItem ListItem { get; }
        IEnumerable<ISPContentType> ContentTypes { get; }
        bool IsFirstItem { get; }
        bool IsNew { get; }
        string DestinationUrl { get; }
    }
}
