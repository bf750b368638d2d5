/*
 * Holds two matching pairs of lists: site columns and content types read through CSOM, next to
 * those parsed from template XML. The setters are private, so only this class can assign them.
 */
using System.Collections.Generic;
using RallaVik.DMF.PnpCore.Domain.Csom;
using RallaVik.DMF.PnpCore.Domain.PnP;

namespace RallaVik.DMF.PnpCore.Domain.Discrepancy
{
    public class DataMap
    {
        public List<CsomField> Existing_SiteColumns { get; private set; }
        public List<CsomContentType> Existing_ContentTypes { get; private set; }

        public List<SiteColumn> Xml_SiteColumns { get; private set; }
        public List<ContentType> Xml_ContentTypes { get; private set; }
    }
}
