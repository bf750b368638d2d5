// Stand-in for Microsoft.Office.Interop.Word.Selection, Range, InlineShapes, InlineShape, Hyperlinks, Hyperlink and
// Shape (Word interop, not served here).
// ComImport (with stand-in GUIDs) lets callers leave out "ref" on the optional arguments, as with the real interop types.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("5E0C4C1B-7A55-4C1D-9B61-0D2E1A7C3F02")]
    public interface Selection
    {
        string Text { get; set; }
        Range Range { get; }
        InlineShapes InlineShapes { get; }
        void InsertFile(string FileName, [Optional] ref object Range, [Optional] ref object ConfirmConversions, [Optional] ref object Link, [Optional] ref object Attachment);
    }

    public interface Range
    {
        string Text { get; set; }
    }

    [ComImport, Guid("5E0C4C1B-7A55-4C1D-9B61-0D2E1A7C3F03")]
    public interface InlineShapes
    {
        InlineShape AddPicture(string FileName, [Optional] ref object LinkToFile, [Optional] ref object SaveWithDocument, [Optional] ref object Range);
    }

    public interface InlineShape
    {
    }

    [ComImport, Guid("5E0C4C1B-7A55-4C1D-9B61-0D2E1A7C3F04")]
    public interface Hyperlinks
    {
        Hyperlink Add(object Anchor, [Optional] ref object Address, [Optional] ref object SubAddress, [Optional] ref object ScreenTip, [Optional] ref object TextToDisplay, [Optional] ref object Target);
    }

    public interface Hyperlink
    {
        string TextToDisplay { get; set; }
    }

    public interface Shape
    {
    }
}
