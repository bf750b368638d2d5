/*
 * View field set: the field names and their schema XML.
 */
namespace RallaVik.DMF.ServiceTypes.Rest{
    public class  ViewFields : RestObject {
        public ViewFieldFields Items { get; set; }

        public string SchemaXml { get; set; }
    }
}
