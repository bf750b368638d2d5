// Stand-in for Microsoft.Office.Interop.Outlook.MailItem (Outlook interop, not served here): the mail item
// interface, without members until a caller needs them.
namespace Microsoft.Office.Interop.Outlook
{
    public interface MailItem
    {
        string Subject { get; set; }

        Attachments Attachments { get; }

        Inspector GetInspector { get; }
    }
}
