/*
 * URL field value: the address and its description text.
 */
namespace RallaVik.DMF.ServiceTypes.Rest {
    public class UrlProperty : RestObject {
        public string Description { get; set; }

        public string Url { get; set; }

    }
}
