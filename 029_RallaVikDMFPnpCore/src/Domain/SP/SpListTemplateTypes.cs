/*
 * SharePoint list template ids as strings: 100 for a generic list and 101 for a document library.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
    public struct SpListTemplateTypes
    {
        public const String GenericList = "100";
        public const String DocumentLibrary = "101";
    }
}
