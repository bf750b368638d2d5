/*
 * Table of search result rows.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {

    public class Table : RestObject {
        public Rows Rows { get; set; }
    }
}
