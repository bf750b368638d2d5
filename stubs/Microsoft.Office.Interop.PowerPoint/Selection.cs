// Stand-in for Microsoft.Office.Interop.PowerPoint.Selection, SlideRange, Shapes, Shape, TextFrame, TextRange and
// PpSelectionType (PowerPoint interop, not served here).
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public interface Selection
    {
        PpSelectionType Type { get; }
        TextRange TextRange { get; }
        SlideRange SlideRange { get; }
        ShapeRange ShapeRange { get; }
    }

    public interface ShapeRange
    {
        void Delete();
    }

    public interface SlideRange
    {
        Shapes Shapes { get; }
    }

    public interface Shapes
    {
        Shape AddPicture(string FileName, MsoTriState LinkToFile, MsoTriState SaveWithDocument, float Left, float Top, float Width = -1f, float Height = -1f);
        Shape AddTextbox(MsoTextOrientation Orientation, float Left, float Top, float Width, float Height);
        Shape AddLine(float BeginX, float BeginY, float EndX, float EndY);
    }

    public interface Shape
    {
        TextFrame TextFrame { get; }
        void Select(MsoTriState Replace = MsoTriState.msoTrue);
    }

    public interface TextFrame
    {
        TextRange TextRange { get; }
    }

    public interface TextRange
    {
        string Text { get; set; }
        TextRange InsertAfter(string NewText = "");
    }

    public enum PpSelectionType
    {
        ppSelectionNone = 0,
        ppSelectionSlides = 1,
        ppSelectionShapes = 2,
        ppSelectionText = 3
    }
}
