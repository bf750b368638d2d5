// Stand-in for Aspose.Cells.Workbook and its worksheets (Aspose.Cells is not to be used): a new workbook holds one
// blank worksheet; opening, copying a sheet and saving throw NotSupportedException, as nothing is read or rendered.
using System;
using System.Collections.Generic;
using System.IO;

namespace Aspose.Cells
{
    public enum FileFormatType
    {
        Unknown,
        Csv,
    }

    public enum SaveFormat
    {
        Unknown,
        Xps,
    }

    public class Workbook
    {
        public Workbook()
        {
            Worksheets.Add(new Worksheet());
        }

        public Workbook(Stream stream) => throw NotAvailable();

        public Workbook(string file) => throw NotAvailable();

        public FileFormatType FileFormat { get; set; }

        public WorksheetCollection Worksheets { get; } = new WorksheetCollection();

        public void Save(Stream stream, SaveFormat saveFormat) => throw NotAvailable();

        public void Save(string fileName) => throw NotAvailable();

        internal static NotSupportedException NotAvailable() =>
            new NotSupportedException("Aspose.Cells is a stand-in here: it opens, renders and converts nothing.");
    }

    public class WorksheetCollection : List<Worksheet>
    {
    }

    public class Worksheet
    {
        public PageSetup PageSetup { get; } = new PageSetup();

        public void Copy(Worksheet sourceSheet) => throw Workbook.NotAvailable();
    }

    public class PageSetup
    {
        public int Zoom { get; set; } = 100;
        public double LeftMargin { get; set; }
        public double RightMargin { get; set; }
        public double TopMargin { get; set; }
        public double BottomMargin { get; set; }
    }
}
