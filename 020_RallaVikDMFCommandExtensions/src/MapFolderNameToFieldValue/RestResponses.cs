using System.Collections.Generic;
using Newtonsoft.Json;

namespace RallaVik.DMF.CommandExtensions.MapFolderNameToFieldValue
{
    /// <summary>
    /// These classes match SharePoint REST verbose JSON, which wraps payloads in "d". Property
    /// names must equal the JSON member names, hence d, results and __metadata as written.
    /// </summary>
    internal class ContainerDataResponse
    {
        public ContainerData d { get; set; }
    }

    internal class ContainerData : Data
    {
        public ListItemAllFieldsData ListItemAllFields { get; set; }
        /// <summary>
        /// This property is recursive, so a folder chain deserializes only as deep as the query
        /// expanded it.
        /// </summary>
        public ContainerData ParentFolder { get; set; }
        public string ServerRelativeUrl { get; set; }
    }

    internal class ListItemAllFieldsData : Data
    {
        public NameData ContentType { get; set; }
        public ParentListData ParentList { get; set; }
        public string ContentTypeId { get; set; }
    }

    internal class ParentListData : Data
    {
        public IdData ParentWeb { get; set; }
        public ContainerData RootFolder { get; set; }
    }

    internal class NameData : Data
    {
        public string Name { get; set; }
    }

    internal class IdData : Data
    {
        public string Id { get; set; }
    }

    internal class Data
    {
        public Metadata __metadata { get; set; }
    }

    /// <summary>
    /// __metadata is kept as a string dictionary, so its members are captured without a property
    /// for each one.
    /// </summary>
    internal class Metadata : Dictionary<string, string>
    {
    }

    internal class TaxonomyQueryResponse
    {
        public TaxonomyQueryResults d { get; set; }
    }

    internal class TaxonomyQueryResults
    {
        public List<TaxonomyItemData> results { get; set; }
    }

    internal class TaxonomyItemData : LookupData
    {
        public string IdForTerm { get; set; }
    }

    internal class LookupQueryResponse
    {
        public LookupQueryResults d { get; set; }
    }

    internal class LookupQueryResults
    {
        public List<LookupData> results { get; set; }
    }

    internal class LookupData : Data
    {
        public int Id { get; set; }

        // With taxonomy or a lookup field the following select query returns the associated ID as this element. We have to use this dumb looking property name because we need to provide this name in the select queries as the value
        // of the key "LookupListFieldInternalName" and the values have to have a property in these classes as a result of the json payload.
        public static readonly string FakeFieldName = "FakeFieldName_0131608b_0264_45e8_876d_152ee28cc26d";
        /// <summary>
        /// This property name must stay identical to the FakeFieldName string. If one changes
        /// without the other, the value is never filled.
        /// </summary>
        public string FakeFieldName_0131608b_0264_45e8_876d_152ee28cc26d { get; set; }
    }
}
