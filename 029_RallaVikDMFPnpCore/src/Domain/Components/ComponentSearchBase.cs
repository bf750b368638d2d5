/*
 * Abstract base for search components that keep raw XML nodes rather than typed properties and
 * turn them back into one XML string.
 */
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using RallaVik.DMF.PnpCore.Domain.Common;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    public abstract class ComponentSearchBase : CommonBase
    {
        [XmlIgnore]
        public virtual XmlNode[] XmlNodes { get; set; }

        public virtual string ToXml()
        {
            var builder = new StringBuilder();
            // XmlNodes must be set before calling; each node's outer XML is appended in order with
            // no separator.
            foreach (var node in XmlNodes)
            {
                builder.Append(node.OuterXml);
            }

            return builder.ToString();
        }
    }
}
