using System.Runtime.Serialization;
using System.Xml;

namespace RallaVik.DMF.ServiceTypes.ServiceContracts
{
    /// <summary>
    /// An XML document as the local service's operations carry it: its markup. The data contract serializer takes an
    /// XmlDocument for a collection it cannot fill, so an operation returning one never answers. Callers take it as the
    /// XmlDocument it stands for.
    /// </summary>
    [DataContract]
    public sealed class XmlDocumentData
    {
        [DataMember]
        public string Xml { get; set; }

        public static implicit operator XmlDocument(XmlDocumentData data)
        {
            if (data == null)
                return null;
            var document = new XmlDocument();
            if (!string.IsNullOrEmpty(data.Xml))
                document.LoadXml(data.Xml);
            return document;
        }

        public static implicit operator XmlDocumentData(XmlDocument document) => document == null ? null : new XmlDocumentData { Xml = document.OuterXml };
    }
}
