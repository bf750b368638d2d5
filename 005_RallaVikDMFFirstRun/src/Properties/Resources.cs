using System.IO;

namespace RallaVik.DMF.FirstRun.Properties
{
    /// <summary>
    /// The wizard's binary resources, embedded from the Resources folder: the PnP template of the sample library and a zip
    /// of the sample files uploaded into it.
    /// </summary>
    internal static class Resources
    {
        internal static byte[] SampleLibraryTemplateXmlV202002 => Read("SampleLibraryTemplateXmlV202002");

        internal static byte[] SampleFiles => Read("SampleFiles");

        private static byte[] Read(string name)
        {
            using (var stream = typeof(Resources).Assembly.GetManifestResourceStream("RallaVik.DMF.FirstRun.Resources." + name))
            using (var bytes = new MemoryStream())
            {
                stream.CopyTo(bytes);
                return bytes.ToArray();
            }
        }
    }
}
