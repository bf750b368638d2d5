// Stand-in for Aspose.Cells.Rendering / Aspose.Cells.Drawing (Aspose.Cells is not to be used): the options are
// kept, but a sheet renders to no image (NotSupportedException).
using System.Drawing;

namespace Aspose.Cells.Drawing
{
    public enum ImageType
    {
        Unknown,
        Jpeg,
    }
}

namespace Aspose.Cells.Rendering
{
    public class ImageOrPrintOptions
    {
        public Drawing.ImageType ImageType { get; set; }
        public bool OnePagePerSheet { get; set; }
    }

    public class SheetRender
    {
        public SheetRender(Worksheet worksheet, ImageOrPrintOptions options)
        {
        }

        public Bitmap ToImage(int pageIndex) => throw Workbook.NotAvailable();
    }
}
