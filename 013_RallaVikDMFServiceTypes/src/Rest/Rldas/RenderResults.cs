/*
 * Result of a render-list-data call: the page of list data, the offered content types and the
 * folder-creation flag.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Rldas {
    public class RenderResults {
        public ListData ListData { get; set; }

        public AvailableContentType[] AvailableContentTypes { get; set; }
        public AvailableContentType[] FolderContentTypeOrder { get; set; }
        public bool AllowCreateFolder { get; set; }
    }
}
