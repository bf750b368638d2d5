/*
 * Describes a document set to create: its keys, URL, name, parent content type, column values and
 * components. OperationHelper.CreateDocumentSet either builds it empty or gets it from
 * XmlFileHelper, then sets every property except ColumnValues.
 */
using System.Collections.Generic;
using RallaVik.Solutions.Provisioning.Interfaces;
using RallaVik.Solutions.Provisioning.Utilities.Domain.Xml;

namespace RallaVik.Solutions.Provisioning.Utilities.Domain
{
    public class DocumentSet : IDocumentSet
    {
        public string OptionKey { get; set; }
        public string PackageKey { get; set; }
        public string Url { get; set; }
        public string Name { get; set; }
        public string ParentContentTypeId { get; set; }
        public IDocumentSet_ColumnValue[] ColumnValues { get; set; }
        public IPackageComponent[] Components { get; set; }

        /// <summary>
        /// With this constructor ColumnValues stays null, because only the XML path fills it.
        /// </summary>
        public DocumentSet()
        {
        }

        /// <summary>
        /// Copies only the column values, so every other property is null until the caller sets it;
        /// dtoDocumentSet and its ColumnValues must not be null.
        /// </summary>
        public DocumentSet(XmlDocumentSet dtoDocumentSet)
        {
            var list = new List<DocumentSetColumnValue>();
            foreach (var columnXml in dtoDocumentSet.ColumnValues)
            {
                list.Add(new DocumentSetColumnValue(columnXml));
            }
            var columnValues = list.ToArray();
            ColumnValues = columnValues;
        }
    }
}
