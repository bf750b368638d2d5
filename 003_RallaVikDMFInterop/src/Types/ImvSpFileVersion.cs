/*
 * One file version: a settable comment, creator, number, size and URI, plus a read-only
 * latest-version flag.
 */
using RallaVik.SharePoint.Types;
using System;

namespace RallaVik.DMF.Interop.Types
{
    public interface ImvSpFileVersion
    {
        String Comments { get; set; }
        DateTime Created { get; set; }
        String CreatedBy { get; set; }
        bool IsLatestVersion { get; }
        String Number { get; set; }
        int Size { get; set; }
        Uri Uri { get; set; }
    }
}
