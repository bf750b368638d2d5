using RallaVik.DMF.PnpCore.Domain.Common;
using RallaVik.DMF.PnpCore.Helpers;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Components
{
    /// <summary>
    /// ComponentPnpBase is container for a collection of XMLNodes. System.Xml.Serialization cannot
    /// handle property types of XMLNode[].
    /// XMLNode cannot handle the nested element yet the unique namespaces at each level so we strip the namespace at design time.
    /// </summary>
    public abstract class ComponentPnpBase<T> : Common.CommonBase
    {
        /// <summary>
        /// Derived classes override this with their own XmlAnyElement filter.
        /// </summary>
        [XmlIgnore]
        public virtual XmlNode[] XmlNodes { get; set; }

        [XmlIgnore]
        public virtual bool IncludeNamespace { get; set; } = true;
        /// <summary>
        /// XmlNodes must be set, or the loop throws; each node is deserialised separately.
        /// </summary>
        public virtual List<T> ToObjects()
        {
            var ret_value = new List<T>();
            foreach (var item in this.XmlNodes)
            {
                ret_value.Add(DeserialisationHelper.DeserialiseXmlNode<T>(item, IncludeNamespace, true));
            }
            return ret_value;
        }
        public virtual string ToXml()
        {
            var builder = new StringBuilder();
            foreach (var item in this.XmlNodes)
            {
                // The PnP namespace is removed so the fragments can be joined and read without it.
                builder.Append(item.OuterXml.RemovePnpNamespace());
            }
            return builder.ToString();
        }
    }
}
