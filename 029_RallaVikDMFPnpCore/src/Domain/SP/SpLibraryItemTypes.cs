/*
 * Type names that tell document sets apart from plain folders among library items.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
    // ReSharper disable once InconsistentNaming
    public struct SpLibraryItemTypes
    {
        public const String DocumentSet = "DocumentSet";
        public const String Folder = "Folder";
    }
}
