/*
 * Settable location of a file: its name, full URL, list URL and name, server and site.
 */
using System;

namespace RallaVik.DMF.Interop.Types
{
    public interface ImvSpFileLocation
    {
        String FileName { get; set; }
        String FullUrl { get; set; }
        String ListFullUrl { get; set; }
        String ListName { get; set; }
        Server Server { get; set; }
        String Site { get; set; }
    }
}
