// Stand-in for Aspose.Pdf.Facades.PdfFileEditor (Aspose.Pdf is not to be used): concatenating throws
// NotSupportedException, as no PDF is written.
namespace Aspose.Pdf.Facades
{
    public class PdfFileEditor
    {
        public bool Concatenate(string[] inputFiles, string outputFile) => throw Document.NotAvailable();
    }
}
