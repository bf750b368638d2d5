/*
 * Email metadata with the same members as IOutlookItemProperties, plus PropData as an XmlNode and
 * Values typed as string to string. Dates such as ReceivedTime and Senton stay strings, so
 * consumers must parse them.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Xml;

namespace RallaVik.DMF.Extensibility.PEF
{
    [Guid("8C007C01-A18F-46F8-8875-CEE8890D02D5")]
    [ComVisible(true)]
    public interface IEmailProperties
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
        /// <summary>
        /// Raw XML node, the only member here that IOutlookItemProperties lacks.
        /// </summary>
        XmlNode PropData { get; set; }
        string ReceivedTime { get; set; }
        string Sensitivity { get; set; }
        string Senton { get; set; }
        string TextSample { get; set; }
        string Title { get; set; }
        string To { get; set; }
        string ToAddress { get; set; }
        /// <summary>
        /// Typed IDictionary&lt;string, string&gt;, unlike the non-generic IDictionary on
        /// IOutlookItemProperties, so values read back need no cast.
        /// </summary>
        IDictionary<string, string> Values { get; set; }
        string EmailProp_EntryId { get; set; }
        string EmailProp_FormattedFilename { get; set; }
        bool IsSupportedType { get; set; }
        bool IsMessage { get; set; }
        string EmailProp_Subject { get; set; }
        string Body { get; set; }
    }
}
