// Stand-in for Aspose.Slides.Presentation and its slides (Aspose.Slides is not to be used): a new presentation holds
// one blank slide that can be cloned, inserted and removed; opening, rendering and saving throw NotSupportedException.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;

namespace Aspose.Slides
{
    public enum ImageFormat
    {
        Png,
        Jpeg,
    }

    /// <summary>A rendered slide image.</summary>
    public interface IImage : IDisposable
    {
        void Save(Stream stream, ImageFormat format);
    }

    public class Presentation
    {
        public Presentation()
        {
            Slides.Add(new Slide());
        }

        public Presentation(Stream stream) => throw NotAvailable();

        public Presentation(string file) => throw NotAvailable();

        public SlideCollection Slides { get; } = new SlideCollection();

        public void Save(Stream stream, Export.SaveFormat format) => throw NotAvailable();

        public void Save(string fileName, Export.SaveFormat format) => throw NotAvailable();

        internal static NotSupportedException NotAvailable() =>
            new NotSupportedException("Aspose.Slides is a stand-in here: it opens, renders and converts nothing.");
    }

    public class Slide
    {
        public IImage GetImage(float scaleX, float scaleY) => throw Presentation.NotAvailable();

        public IImage GetImage(Size imageSize) => throw Presentation.NotAvailable();
    }

    public class SlideCollection : List<Slide>
    {
        public Slide AddClone(Slide sourceSlide)
        {
            var clone = new Slide();
            Add(clone);
            return clone;
        }

        public Slide InsertClone(int index, Slide sourceSlide)
        {
            var clone = new Slide();
            Insert(index, clone);
            return clone;
        }
    }
}

namespace Aspose.Slides.Export
{
    public enum SaveFormat
    {
        Pdf,
        Xps,
    }
}
