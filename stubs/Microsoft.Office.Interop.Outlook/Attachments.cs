// Stand-in for the Outlook interop item types (Outlook interop, not served here): attachments, the inspector and
// the enums the callers pass.
namespace Microsoft.Office.Interop.Outlook
{
    public interface Attachments
    {
        Attachment Add(object Source, object Type, object Position, object DisplayName);
    }

    public interface Attachment
    {
    }

    public interface Inspector
    {
        void Activate();
    }

    public enum OlItemType
    {
        olMailItem = 0
    }

    public enum OlAttachmentType
    {
        olByValue = 1
    }
}
