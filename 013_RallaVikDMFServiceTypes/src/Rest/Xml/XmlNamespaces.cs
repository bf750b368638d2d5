/*
 * XML namespaces for Atom and for the dataservices data and metadata elements. Combining one with
 * a local name using + gives an XName.
 */
using System.Xml.Linq;

namespace RallaVik.DMF.ServiceTypes.Rest.Xml
{
    public static class XmlNamespaces
    {
        public static readonly XNamespace Atom = "http://www.w3.org/2005/Atom";

        public static readonly XNamespace Dataservices = "http://schemas.microsoft.com/ado/2007/08/dataservices";

        public static readonly XNamespace Metadata = "http://schemas.microsoft.com/ado/2007/08/dataservices/metadata";
    }
}
