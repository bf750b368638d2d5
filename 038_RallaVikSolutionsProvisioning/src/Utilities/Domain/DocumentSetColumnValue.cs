/*
 * Holds one name/value pair for a document set column, set either directly or copied from its XML
 * counterpart.
 */
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Utilities.Domain.Xml;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class DocumentSetColumnValue : IDocumentSet_ColumnValue
    {
        public string Name { get; set; }
        public string Value { get; set; }

        public DocumentSetColumnValue(string name, string value)
        {
            Name = name;
            Value = value;
        }

        /// <summary>
        /// The strings are copied as they are, with no trimming or checking.
        /// </summary>
        public DocumentSetColumnValue(XmlDocumentSetColumnValue columnValue)
        {
            Name = columnValue.Name;
            Value = columnValue.Value;
        }
    }
}
