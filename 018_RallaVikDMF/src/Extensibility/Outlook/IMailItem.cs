using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    /// <summary>
    /// The mail fields that workflow rules are evaluated against.
    /// </summary>
    [ComVisible(false)]
    [Guid("F3301947-DCF3-4444-9505-168175834177")]
    public interface IMailItem
    {
        string Body { get; set; }
        string Subject { get; set; }
        string To { get; set; }
        string CC { get; set; }
        string BCC { get; set; }
        string From { get; set; }
        string Location { get; set; }
        string ToSMTPAddresses { get; }
        string ToAddresses { get; }
        string FromSMTPAddresses { get; }
        string FromAddresses { get; }
        string CCSMTPAddresses { get; }
        string CCAddresses { get; }
        string BCCSMTPAddresses { get; }
        string BCCAddresses { get; }
        IDictionary<string, string> DefaultMetadata { get; set; }
        string TransportMessageHeaders { get; }
    }
}
