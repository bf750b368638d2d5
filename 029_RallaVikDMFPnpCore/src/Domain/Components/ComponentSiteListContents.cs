/*
 * Reads a component's list-content markup into a tree of document sets and folders under a root
 * SiteListContents item. The item carries the payload file and payload type given as attributes.
 * Each child node is reparsed as an XElement and walked recursively. DocumentSet and Folder
 * elements are added to their parent's collections keyed by name hash code and become the parent
 * for their own children. Any other element ends its branch.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Domain.MV;
using RallaVik.DMF.PnpCore.Helpers;
using System;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    [Serializable]
    [XmlType(TypeName = "Component")]
    public class ComponentSiteListContents : CommonBase
    {
        /// <summary>
        /// This attribute tells the processor that the folder contains document set content. While Sharepoint considers the contents of the folder document set it is still just a folder.
        /// </summary>
        [XmlAttribute(AttributeName = "InjectDocumentSet")]
        public bool InjectDocumentSet { get; set; }
        public bool Has_Payload()
        {
            return !string.IsNullOrWhiteSpace(PayloadFile);
        }
        [XmlAttribute(AttributeName = "Payload")]
        public string PayloadFile { get; set; }

        [XmlAttribute(AttributeName = "PayloadType")]
        public PayloadType PayloadType { get; set; } = PayloadType.BuiltIn;
        /// <summary>
        /// Only a null array counts as no contents, so an empty array still returns true.
        /// </summary>
        public bool Has_Contents()
        {
            return ChildXmlNodes != null;
        }

        /// <summary>
        /// Captures every child element not bound elsewhere, whatever its name.
        /// </summary>
        [XmlAnyElement]
        public XmlNode[] ChildXmlNodes { get; set; }
        public SiteListContents Get_Content(string globalContentID)
        {
            // The root item is named "Root", and the payload settings apply to the whole tree.
            var ret_value = new SiteListContents(globalContentID, "Root", PayloadType, PayloadFile);
            if (Has_Contents())
            {
                foreach (var item in ChildXmlNodes)
                {
                    var element = XElement.Parse(item.OuterXml);
                    Get_Content(element, ret_value);
                }
            }
            return ret_value;
        }
        /// <summary>
        /// The element is deserialised and attached to parentItem, then its children are visited
        /// with the new item as their parent, so nesting in the XML becomes nesting in the tree.
        /// </summary>
        private void Get_Content(XElement element, SiteListContentBaseItem parentItem)
        {
            SiteListContentBaseItem new_ParentItem;
            switch (element.Name.LocalName)
            {
                case "DocumentSet":
                    var documentSet = DeserialisationHelper.DeserialiseDocumentSet(element);
                    parentItem.DocumentSets.Add(documentSet.Name_HashCode, documentSet);
                    new_ParentItem = documentSet;
                    break;
                case "Folder":
                    var folder = DeserialisationHelper.Deserialise_Folder(element);
                    parentItem.Folders.Add(folder.Name_HashCode, folder);
                    new_ParentItem = folder;
                    break;
                // An element that is neither DocumentSet nor Folder is ignored together with all
                // its descendants.
                default:
                    return;
            }
            if (element.HasElements)
            {
                foreach (XElement childElement in element.Elements())
                {
                    Get_Content(childElement, new_ParentItem);
                }
            }
        }

    }
}
