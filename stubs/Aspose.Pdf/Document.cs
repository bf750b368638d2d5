// Stand-in for Aspose.Pdf.Document and its pages (Aspose.Pdf is not to be used): a new document collects pages and
// paragraphs in memory; opening, saving and rendering throw NotSupportedException, as nothing is read or written.
using System;
using System.Collections.Generic;
using System.IO;

namespace Aspose.Pdf
{
    public class Document : IDisposable
    {
        public Document()
        {
        }

        public Document(Stream input) => throw NotAvailable();

        public Document(string filename, LoadOptions options) => throw NotAvailable();

        public PageCollection Pages { get; } = new PageCollection();

        public void Save(string outputFileName) => throw NotAvailable();

        public void Save(Stream outputStream, SaveOptions options) => throw NotAvailable();

        public void Dispose()
        {
        }

        internal static NotSupportedException NotAvailable() =>
            new NotSupportedException("Aspose.Pdf is a stand-in here: it opens, renders and converts nothing.");
    }

    /// <summary>The pages of a document; indexes start at 1.</summary>
    public class PageCollection
    {
        private readonly List<Page> _pages = new List<Page>();

        public int Count => _pages.Count;

        public Page this[int index] => _pages[index - 1];

        public Page Add()
        {
            var page = new Page();
            _pages.Add(page);
            return page;
        }

        public void Add(Page page) => _pages.Add(page);
    }

    public class Page
    {
        public Paragraphs Paragraphs { get; } = new Paragraphs();
    }

    public class Paragraphs : List<BaseParagraph>
    {
    }

    public abstract class BaseParagraph
    {
    }

    public class Image : BaseParagraph
    {
        public Stream ImageStream { get; set; }
    }

    public class LoadOptions
    {
    }

    public class HtmlLoadOptions : LoadOptions
    {
    }

    public class SaveOptions
    {
    }

    public class XpsSaveOptions : SaveOptions
    {
    }
}

namespace Aspose.Pdf.Text
{
    public class TextFragment : BaseParagraph
    {
        public TextFragment(string text)
        {
            Text = text;
        }

        public string Text { get; set; }
    }
}

namespace Aspose.Pdf.Devices
{
    public class Resolution
    {
        public Resolution(int value)
        {
            X = Y = value;
        }

        public int X { get; }
        public int Y { get; }
    }

    public class JpegDevice
    {
        public JpegDevice(Resolution resolution, int quality)
        {
        }

        public void Process(Page page, Stream output) => throw Document.NotAvailable();
    }
}
