/*
 * Refinement block of a search response: its refiners and properties, with template ids and titles
 * kept as untyped objects.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {
    public class RefinementResults : RestObject {
        public object GroupTemplateId { get; set; }
        public object ItemTemplateId { get; set; }
        public SearchResultProperties Properties { get; set; }

        public Refiners Refiners { get; set; }

        public object ResultTitle { get; set; }
        public object ResultTitleUrl { get; set; }
    }
}
