/*
 * Bit flags that choose which parts a list-data render returns; each member is a single bit, so
 * several combine with the | operator.
 */
using System;

namespace RallaVik.DMF.ServiceTypes.Rest.Rldas
{
    // https://msdn.microsoft.com/en-us/library/microsoft.sharepoint.client.renderlistdataoptions.aspx
    [Flags]
    public enum RenderOption
    {
        /// <summary>
        /// None sets no bit; for example, ListData|ListSchema is 0x6 and asks for both parts.
        /// </summary>
        None = 0x00000000,
        ContextInfo = 0x00000001,
        ListData = 0x00000002,
        ListSchema = 0x00000004,
        MenuView = 0x00000008,
        ListContentType = 0x00000010,
        FileSystemItemId = 0x00000020,
        ClientFormSchema = 0x00000040,
        QuickLaunch = 0x00000080,
        Spotlight = 0x00000100,
        Visualization = 0x00000200,
        ViewMetadata = 0x00000400,

        /// <summary>
        /// The members from here on continue the single-bit sequence up to 0x20000.
        /// </summary>
        DisableAutoHyperlink = 0x00000800,
        EnableMediaTAUrls = 0x00001000,
        ParentInfo = 0x00002000,
        PageContextInfo = 0x00004000,
        ClientSideComponentManifest = 0x00008000,
        AvailableContentTypes = 0x00010000,
        FolderContentTypeOrder = 0x00020000,
    }
}
