// Stand-in for Aspose.Diagram.Diagram (Aspose.Diagram is not to be used): opening a drawing throws
// NotSupportedException, as nothing is read or converted.
using System;

namespace Aspose.Diagram
{
    public enum SaveFileFormat
    {
        PDF,
    }

    public class Diagram
    {
        public Diagram(string fileName) => throw new NotSupportedException(
            "Aspose.Diagram is a stand-in here: it opens and converts nothing.");

        public void Save(string fileName, SaveFileFormat format) => throw new NotSupportedException();
    }
}
