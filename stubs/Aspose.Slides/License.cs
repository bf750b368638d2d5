// Stand-in for Aspose.Slides.License (Aspose.Slides is not to be used). SetLicense only reads the stream it
// is given (none is shipped, so it is often null); it validates nothing and licenses nothing.
using System.IO;

namespace Aspose.Slides
{
    public class License
    {
        public void SetLicense(Stream licenseStream)
        {
            licenseStream?.CopyTo(Stream.Null);
        }
    }
}
