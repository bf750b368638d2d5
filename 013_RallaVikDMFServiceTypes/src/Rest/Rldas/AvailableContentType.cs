/*
 * Plain data holder for one content type offered when list data is rendered. Every attribute,
 * including Fields, is kept as a string.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Rldas {
    public class AvailableContentType { 
        public string TemplateUrl { get; set; }
        public string ContentTypeId { get; set; }
        public string IconUrl { get; set; }
        public string DisplayName { get; set; }
        public string ClientFormCustomFormatter { get; set; }
        public string Fields { get; set; }
        public string Description { get; set; }
        public string CTypeId { get; set; }
        public string DocSetUrl { get; set; }
    }
}
