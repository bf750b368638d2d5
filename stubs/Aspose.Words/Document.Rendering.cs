// Stand-in for the loading, rendering and saving members of Aspose.Words.Document (Aspose.Words is not to be used):
// they throw NotSupportedException, as no document is read from a stream, rendered or converted.
using System;
using System.Drawing;
using System.IO;

namespace Aspose.Words
{
    public enum SaveFormat
    {
        Unknown,
        Pdf,
        Xps,
    }

    public enum LoadFormat
    {
        Auto,
        Mhtml,
    }

    public partial class Document
    {
        public Document(Stream stream) => throw NotAvailable();

        public Document(Stream stream, Loading.LoadOptions loadOptions) => throw NotAvailable();

        public int PageCount => throw NotAvailable();

        public Rendering.PageInfo GetPageInfo(int pageIndex) => throw NotAvailable();

        public float RenderToScale(int pageIndex, Graphics graphics, float x, float y, float scale) => throw NotAvailable();

        public void Save(string fileName) => throw NotAvailable();

        public void Save(string fileName, Saving.SaveOptions saveOptions) => throw NotAvailable();

        public void Save(Stream stream, SaveFormat saveFormat) => throw NotAvailable();

        public void Save(Stream stream, Saving.SaveOptions saveOptions) => throw NotAvailable();

        private static NotSupportedException NotAvailable() =>
            new NotSupportedException("Aspose.Words is a stand-in here: it loads no stream, renders and converts nothing.");
    }
}

namespace Aspose.Words.Rendering
{
    public class PageInfo
    {
        private PageInfo()
        {
        }

        public Size GetSizeInPixels(float scale, float dpi) => Size.Empty;
    }
}

namespace Aspose.Words.Loading
{
    public class LoadOptions
    {
        public LoadFormat LoadFormat { get; set; }
    }

    public class HtmlLoadOptions : LoadOptions
    {
    }
}

namespace Aspose.Words.Saving
{
    public class SaveOptions
    {
    }

    public class PdfSaveOptions : SaveOptions
    {
    }

    public class XpsSaveOptions : SaveOptions
    {
        public PageSet PageSet { get; set; }
    }

    public class PageSet
    {
        public PageSet(params int[] pages)
        {
            Pages = pages;
        }

        public int[] Pages { get; }
    }
}
