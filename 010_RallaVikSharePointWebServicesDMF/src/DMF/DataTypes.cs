#pragma warning disable 1591

namespace RallaVik.SharePoint.WebServices.DMF.DMF {
    using System.Xml.Serialization;

    // Data types of the message service as the server sends and takes them.
    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class ValidateItemsArg {
        public string LibraryName { get; set; }
        public validateItem[] Items { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class validateItem {
        public string Id { get; set; }
        public validateFieldValue[] Values { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class validateFieldValue {
        public string displayName { get; set; }
        public string fieldName { get; set; }
        public string fieldType { get; set; }
        public string value { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class HoldItem {
        public int ID { get; set; }
        public string Title { get; set; }
        public string ListURL { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class ComplianceItem {
        public string URL { get; set; }
        public string FileLeafRef { get; set; }
        public string ContentType { get; set; }
        public ComplianceData complianceDetails { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class ComplianceData {
        public string FolderPath { get; set; }
        public bool isOnHold { get; set; }
        public bool isRecord { get; set; }
        public bool isExempt { get; set; }
        public bool canUndeclare { get; set; }
        public bool canExempt { get; set; }
        public System.DateTime declareDate { get; set; }
        public RetentionPolicyStage[] RetentionPolicyStages { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class RetentionPolicyStage {
        public string Event { get; set; }
        public string Action { get; set; }
        public string Recurrence { get; set; }
        public string Occurrence { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class FolderMetadataInfo {
        public string Name { get; set; }
        public string Url { get; set; }
        public System.Guid UniqueId { get; set; }
        public bool Exists { get; set; }
        public string DefaultView { get; set; }
        public ContentTypeInfo[] ContentTypeOrder { get; set; }
        public FieldDefaultInfo[] FieldDefaults { get; set; }
        public string[] SharedFields { get; set; }
        public bool Add { get; set; }
        public bool Edit { get; set; }
        public bool Delete { get; set; }
        public bool View { get; set; }
        public bool Open { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class ContentTypeInfo {
        public string Id { get; set; }
        public string Name { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class FieldDefaultInfo {
        public string InternalName { get; set; }
        public string DisplayName { get; set; }
        public string DefaultValue { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class BusinessDataEntityField {
        public string Name { get; set; }
        public string Value { get; set; }
    }

    [XmlType(Namespace = "http://www.rallavik.com.au/DMF/MessageServer")]
    public partial class miveRenListItem {
    }
}

#pragma warning restore 1591
