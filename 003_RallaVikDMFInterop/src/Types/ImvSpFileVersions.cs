/*
 * Versions of a file, looked up by version-number string rather than by position, together with
 * the latest version, the list id and the versioning switch.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using RallaVik.SharePoint.Types;

namespace RallaVik.DMF.Interop.Types
{
    public interface ImvSpFileVersions
    {
        int Count { get; }
        IEnumerator GetEnumerator();
        miveRenFileVersion LatestVersion { get; }
        Guid ListID { get; }
        miveRenFileVersion this[String versionNumber] { get; }
        bool VersioningEnabled { get; }
    }
}
