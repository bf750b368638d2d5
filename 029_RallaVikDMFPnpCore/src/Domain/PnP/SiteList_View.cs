/*
 * XML-mapped list view definition: named attributes fill typed properties, while the view's
 * unmapped child elements land unparsed in ChildXmlNodes. Those nodes are later either
 * deserialised into a SiteList_View_Inner for query, field and row limit details, or joined back
 * into one XML string and passed through Unstandardise_Xml.
 */
using System;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using RallaVik.DMF.PnpCore.Helpers;
using Microsoft.SharePoint.Client;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
    [Serializable]
    [XmlType(TypeName = "View", Namespace = "")]
    public class SiteList_View
    {
        [XmlAttribute(AttributeName = "Name")] public string Name { get; set; }


        [XmlAttribute(AttributeName = "DefaultView")]
        public bool IsDefaultView { get; set; }

        [XmlAttribute(AttributeName = "MobileView")]
        public bool IsMobileView { get; set; }

        [XmlAttribute(AttributeName = "MobileDefaultView")]
        public bool IsMobileDefaultView { get; set; }

        /// <summary>
        /// Backing field that lets the ViewType setter adjust the incoming value; it stays Html
        /// when the Type attribute is absent.
        /// </summary>
        private ViewType _listType = ViewType.Html;

        [XmlAttribute(AttributeName = "Type")]
        public ViewType ViewType
        {
            get { return _listType; }
            set
            {
                // A Calendar view is stored as Calendar combined by bitwise OR with Recurrence, so
                // reading the property back never gives plain Calendar.
                if (value == ViewType.Calendar)
                {
                    _listType = ViewType.Calendar | ViewType.Recurrence;
                }
                else
                {
                    _listType = value;
                }
            }
        }

        [XmlAttribute(AttributeName = "Scope")]
        public ViewScope ViewScope { get; set; }

        [XmlAttribute(AttributeName = "DisplayName")]
        public string DisplayName { get; set; }

        [XmlAttribute(AttributeName = "Url")] public string Url { get; set; }

        [XmlAttribute(AttributeName = "Level")]
        public int Level { get; set; }

        [XmlAttribute(AttributeName = "BaseViewID")]
        public int BaseViewID { get; set; }

        [XmlAttribute(AttributeName = "ContentTypeID")]
        public string ContentTypeID { get; set; }

        public bool Contains_ContentTypeID()
        {
            return string.IsNullOrWhiteSpace(ContentTypeID) == false;
        }

        public string Get_ContentTypeID_HashCode()
        {
            // Throws if ContentTypeID is null, so Contains_ContentTypeID is checked first.
            return ContentTypeID.ToUpper();
        }

        [XmlAttribute(AttributeName = "DefaultViewForContentType")]
        public bool DefaultViewForContentType { get; set; }

        [XmlAttribute(AttributeName = "ImageUrl")]
        public string ImageUrl { get; set; }

        /// <summary>
        /// XmlAnyElement collects every child element not mapped by another property, in document
        /// order.
        /// </summary>
        [XmlAnyElement] public XmlNode[] ChildXmlNodes { get; set; }

        public SiteList_View_Inner Get_Inner_View_Properties()
        {
            try
            {
                StringBuilder sb = new StringBuilder();
                // The child nodes share no parent. They are wrapped in an element named after
                // SiteList_View_Inner, which matches that type's XmlType name, to form one
                // document.
                sb.Append("<" + nameof(SiteList_View_Inner) + ">");

                foreach (XmlNode xmlNode in ChildXmlNodes)
                {
                    sb.Append(xmlNode.OuterXml);
                }

                sb.Append("</" + nameof(SiteList_View_Inner) + ">");
                SiteList_View_Inner siteList_View_Inner =
                    DeserialisationHelper.DeserialiseString<SiteList_View_Inner>(sb.ToString(), false, false, null, true);

                return siteList_View_Inner;
            }
            catch (Exception exception)
            {
                // Any failure, including a null ChildXmlNodes, is rethrown as one
                // ApplicationException carrying the inner message.
                throw new ApplicationException(nameof(SiteList_View) +
                                               ".Get_Inner_View_Properties failed to deserialise the inner list view properties. " +
                                               exception.Message);
            }
        }

        public string Get_ListView_Unstandardised_Xml()
        {
            StringBuilder sb = new StringBuilder();

            foreach (XmlNode xmlNode in ChildXmlNodes)
            {
                sb.Append(xmlNode.OuterXml);
            }

            // Unlike Get_Inner_View_Properties, the nodes are joined with no wrapping element, and
            // errors are not wrapped.
            return sb.ToString().Unstandardise_Xml();
        }
    }
}
