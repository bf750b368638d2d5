/*
 * Options sent with a render-list-data request. The optional flags are nullable, so when
 * RequestBody serializes them with nulls ignored, any option left unset is omitted from the JSON.
 * __metadata is read-only and always names the type SP.RenderListDataParameters.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Rldas {

    public class RenderParameters {
        public bool? AddRequiredFields { get; set; }

        public bool? AllowMultipleValueFilterForTaxonomyFields { get; set; }

        public bool? DatesInUtc { get; set; }

        public bool? ExpandGroups { get; set; }

        public bool? FirstGroupOnly { get; set; }

        public string FolderServerRelativeUrl { get; set; }

        public string ImageFieldsToTryRewriteToCdnUrls { get; set; }

        public string OverrideViewXml { get; set; }

        public string Paging { get; set; }

        public RenderOption RenderOptions { get; set; }

        public bool? ReplaceGroup { get; set; }

        public string ViewXml { get; set; }

        public TypeMetadata __metadata { get; } = new TypeMetadata { type = "SP.RenderListDataParameters" };
    }
}
