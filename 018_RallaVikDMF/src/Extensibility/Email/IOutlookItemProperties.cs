/*
 * Read-write property bag describing one Outlook item, as returned by GetItemProperties.
 * Recipients come as pairs of display text and address (To/ToAddress, Cc/CcAddress), and all times
 * are kept as strings. IEmailProperties carries the same members plus PropData, with Values typed.
 * Neither interface inherits from the other, so moving data between them means copying each
 * property.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Email
{
    [Guid("6D30FF0F-CA06-4474-B687-F1A21F01BF29")]
    [ComVisible(true)]
    public interface IOutlookItemProperties
    {
        int AttachCount { get; set; }
        string Bcc { get; set; }
        string BccAddress { get; set; }
        string Cc { get; set; }
        string CcAddress { get; set; }
        string ConversationId { get; set; }
        string Conversationtopic { get; set; }
        string Filename { get; set; }
        string FirstCreated { get; set; }
        string From { get; set; }
        string FromAddress { get; set; }
        string Importance { get; set; }
        string Itemindex { get; set; }
        string OriginalAuthor { get; set; }
        string OriginalCreated { get; set; }
        string OriginalModified { get; set; }
        string ReceivedTime { get; set; }
        string Sensitivity { get; set; }
        string Senton { get; set; }
        string TextSample { get; set; }
        string Title { get; set; }
        string To { get; set; }
        string ToAddress { get; set; }
        /// <summary>
        /// Non-generic IDictionary, so keys and values come back as object and need casting.
        /// </summary>
        IDictionary Values { get; set; }
        string EmailProp_EntryId { get; set; }
        string EmailProp_FormattedFilename { get; set; }
        bool IsSupportedType { get; set; }
        bool IsMessage { get; set; }
        string EmailProp_Subject { get; set; }
        string Body { get; set; }
    }
}
