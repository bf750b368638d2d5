// Stand-in for Microsoft.Office.Interop.Word.Documents (Word interop, not served here).
using System.Collections;

namespace Microsoft.Office.Interop.Word
{
    public interface Documents : IEnumerable
    {
        Document this[object Index] { get; }
        int Count { get; }
        Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null);
        Document Add(object Template = null, object NewTemplate = null, object DocumentType = null, object Visible = null);
        bool CanCheckOut(string FileName);
        void CheckOut(string FileName);
    }

    public enum WdNewDocumentType
    {
        wdNewBlankDocument = 0
    }
}
