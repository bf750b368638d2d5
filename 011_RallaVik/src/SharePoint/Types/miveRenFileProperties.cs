/*
 * Holds a list of file properties, read from property elements of an XML node or added one by one.
 * ToXml gathers each property's own XML under a single customprops element.
 */
using System.Collections.Generic;
using System.Xml;
using System.Collections;

namespace RallaVik.SharePoint.Types
{
    public class miveRenFileProperties : IEnumerable
    {
        private List<miveRenFileProperty> List = new List<miveRenFileProperty>();

        public miveRenFileProperties()
        {
        }

        public miveRenFileProperties(XmlNode xml)
        {
            // The leading "//" searches the node's whole owner document, not only the node's
            // descendants.
            foreach (XmlNode n in xml.SelectNodes("//property"))
            {
                miveRenFileProperty p = new miveRenFileProperty(n);
                List.Add(p);
            }
        }

        public void Add(miveRenFileProperty newProp)
        {
            List.Add(newProp);
        }

        public void Remove(miveRenFileProperty newProp)
        {
            List.Remove(newProp);
        }

        /// <summary>
        /// An index outside 0 to Count - 1 throws ArgumentOutOfRangeException.
        /// </summary>
        public miveRenFileProperty this[int index]
        {
            get
            {
                return (miveRenFileProperty)List[index];
            }
        }

        public int Count
        {
            get { return List.Count; }
        }

        /*
        * Convert the XML into XML needed for a SharePoint Web service Call
        */
        public XmlNode ToXml()
        {
            // The customprops element belongs to this new document but is never appended to it.
            XmlDocument d = new XmlDocument();
            XmlElement customPropsNode = (XmlElement)d.CreateElement("customprops");
            foreach (miveRenFileProperty p in List)
            {
                XmlNode xml = p.ToXml();

                // Each property's node comes from another document, so it is deep-imported before
                // it is appended.
                customPropsNode.AppendChild(d.ImportNode(xml, true));
            }

            return customPropsNode;
        }

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }
    }
}
