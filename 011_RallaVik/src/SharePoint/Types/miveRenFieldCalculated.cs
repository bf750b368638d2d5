/*
 * Adds the text of a calculated field's Formula child element, read after the base constructor has
 * parsed the common attributes. Formula stays null when there is no such child.
 */
using System;
using System.Xml;

namespace RallaVik.SharePoint.Types
{
    [Serializable()]
    public class miveRenFieldCalculated : miveRenField
    {
        public readonly string Formula;
        public miveRenFieldCalculated(XmlElement field, int serverLCID)
            : base(field, serverLCID)
        {
            XmlNamespaceManager namespaceManager = new XmlNamespaceManager(field.OwnerDocument.NameTable);
            // The prefix is bound to the field's own default namespace so that the lookup matches
            // a Formula child in that same namespace.
            namespaceManager.AddNamespace("ns", field.GetNamespaceOfPrefix(string.Empty));

            XmlElement formulaNode = (XmlElement)field.SelectSingleNode("ns:Formula", namespaceManager);

            if (formulaNode != null)
                Formula = formulaNode.InnerText;
        }
    }
}
