/*
 * SharePoint content type id prefixes, where each child id extends its parent's. Document 0x0101
 * starts with Item 0x01, and both RootOfList and DocumentSet start with Folder 0x0120.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.SP
{
    // https://docs.microsoft.com/en-us/previous-versions/office/developer/sharepoint-2010/jj167383(v%3doffice.14)
    public struct SpContentTypeId
    {
        public const String System = "0x";
        public const String Item  = "0x01";
        public const String Document = "0x0101";
        public const String Folder = "0x0120";
        public const String RootOfList = "0x012001";
        public const String DocumentSet = "0x0120D520";
    }
}
