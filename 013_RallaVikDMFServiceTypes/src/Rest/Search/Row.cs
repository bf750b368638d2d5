/*
 * One search result row, whose cells are a key-value property list.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {
    public class  Row : RestObject {
        public SearchResultProperties Cells { get; set; }

    }
}
