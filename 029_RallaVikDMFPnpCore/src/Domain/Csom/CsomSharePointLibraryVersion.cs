/*
 * Keeps only the major and build numbers of a server version, dropping minor and revision.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.Csom
{
    public class CsomSharePointLibraryVersion
    {
        public readonly int Major;
        public readonly int Build;

        public CsomSharePointLibraryVersion(Version serverVersion)
        {
            Major = serverVersion.Major;
            Build = serverVersion.Build;
        }
    }
}
