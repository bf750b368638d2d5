/*
 * Writes hyperlink fields as an element holding Url and Description children, and as a custom
 * property that stores the URL. The URL is DisplayValue passed through System.Uri and read back as
 * AbsoluteUri, so it comes out normalised; for example, a bare host gains a trailing slash.
 */
using System;
using DMFUtilities;
using rallavik.office.utilities;
using RallaVik.SharePoint.Types;
using XmlConvert = System.Xml.XmlConvert;

namespace RallaVik.DMF.Office
{
    class SpProperty_Url : SpProperty
    {
        internal SpProperty_Url(FieldValue fieldValue, bool isXmlFileFormat)
            : base(fieldValue, isXmlFileFormat)
        {
        }

        internal override string Xml => string.Format("<{0} xmlns='{1}'>" +
                                                      "\r\n\t\t                                    <Url {4}>{2}</Url>" +
                                                      "\r\n\t\t                                    <Description {4}>{3}</Description>" +
                                                      "\r\n\t\t                                </{0}>",
                                                      fieldValue.Field.InternalName,
                                                      SourceID,
                                                      StringUtils.EscapeToXmlSafe(Url),
                                                      StringUtils.EscapeToXmlSafe(Url),
                                                      GetNil());

        internal override void SetCustomDocumentProperty(Microsoft.Office.Core.DocumentProperties props)
        {
            props.TrySetPropertyValue(XmlConvert.DecodeName(fieldValue.Field.InternalName), Url);
        }

        /// <summary>
        /// An empty DisplayValue gives an empty string. A relative or malformed value makes the Uri
        /// constructor throw, and the callers' catch blocks trace that error.
        /// </summary>
        private string Url
        {
            get
            {
                if (string.IsNullOrEmpty(fieldValue.DisplayValue))
                    return string.Empty;

                var url = new Uri(fieldValue.DisplayValue);
                return url.AbsoluteUri;
            }
        }

    }
}
