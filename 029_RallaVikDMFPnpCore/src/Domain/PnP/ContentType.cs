/*
 * XML-serializable model of a content type in the provisioning schema. ContentType carries its
 * attributes, a FieldRefs list and any DocumentSetTemplate elements. Each template nests wrapper
 * arrays: AllowedContentTypes holds AllowedContentType entries, and SharedFields holds SharedField
 * entries. ContentType_FieldRef turns its string ID into a Guid only when Get_Id is called.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP {
    [Serializable]
    [XmlType(TypeName = "ContentType", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
    public class ContentType {
        /// <summary>
        /// Upper-cases ID with the current culture, and XmlIgnore keeps it out of the XML; reading
        /// it while ID is null throws NullReferenceException.
        /// </summary>
        [XmlIgnore]
        public string ID_HashCode { get { return ID.ToUpper(); } }

        [XmlAttribute(AttributeName = "ID")]
        public string ID { get; set; }

        [XmlIgnore]
        public string Name_HashCode { get { return Name.ToUpper(); } }

        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        [XmlAttribute(AttributeName = "Description")]
        public string Description { get; set; }

        [XmlAttribute(AttributeName = "Group")]
        public string Group { get; set; }

        [XmlAttribute(AttributeName = "NewFormUrl")]
        public string NewFormUrl { get; set; }

        [XmlAttribute(AttributeName = "EditFormUrl")]
        public string EditFormUrl { get; set; }

        [XmlAttribute(AttributeName = "DisplayFormUrl")]
        public string DisplayFormUrl { get; set; }

        /// <summary>
        /// Serialized as one FieldRefs wrapper element holding FieldRef children, all in the schema
        /// namespace.
        /// </summary>
        [XmlArray(ElementName = "FieldRefs", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
        [XmlArrayItem(ElementName = "FieldRef", Namespace = "http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema")]
        public List<ContentType_FieldRef> FieldRefs { get; set; }

        /// <summary>
        /// XmlElement on a list means each DocumentSetTemplate element sits directly under
        /// ContentType with no wrapper, one list entry per element.
        /// </summary>
        [XmlElement(ElementName = "DocumentSetTemplate")]
        public List<DocumentSetTemplate> DocumentSetTemplate { get; set; }
    }

    [Serializable]
    public class DocumentSetTemplate {
        [XmlElement(ElementName = "AllowedContentTypes")]
        public AllowedContentTypes[] AllowedContentTypes { get; set; }

        [XmlElement(ElementName = "SharedFields")]
        public SharedFields[] SharedFields { get; set; }
    }

    [Serializable]
    public class SharedFields {
        [XmlElement(ElementName = "SharedField")]
        public SharedField[] SharedField { get; set; }
    }

    [Serializable]
    public class SharedField {
        [XmlAttribute(AttributeName = "ID")]
        public string ID { get; set; }
    }

    [Serializable]
    public class AllowedContentTypes {
        [XmlElement(ElementName = "AllowedContentType")]
        public AllowedContentType[] AllowedContentType { get; set; }
    }

    [Serializable]
    public class AllowedContentType {
        [XmlAttribute(AttributeName = "ContentTypeID")]
        public string ContentTypeID { get; set; }
    }

    [Serializable]
    public class ContentType_FieldRef {
        //#################### Public Proeprties ####################
        [XmlAttribute(AttributeName = "ID")]
        public string ID { get; set; }

        //#################### Public Methods ####################
        public Guid Get_Id() {
            // A null, empty or malformed ID fails TryParse and ends in an ApplicationException
            // that names the raw value, not in a FormatException.
            Guid guid;
            if (Guid.TryParse(ID, out guid)) {
                return guid;
            }
            throw new ApplicationException($"The content type FieldRef with ID of '{ID}' in PnP is invalid");
        }

        [XmlAttribute(AttributeName = "Name")]
        public string Name { get; set; }

        [XmlAttribute(AttributeName = "Required")]
        public bool Required { get; set; }

        [XmlAttribute(AttributeName = "Hidden")]
        public bool Hidden { get; set; }
    }
}
