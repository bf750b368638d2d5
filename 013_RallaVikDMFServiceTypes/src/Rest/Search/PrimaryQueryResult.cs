/*
 * Main part of a search response: the relevant, refinement and custom results with query and rule
 * ids. Special-term results stay untyped.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {

    public class PrimaryQueryResult : RestObject {
        public SearchResultObjects CustomResults { get; set; }

        public string QueryId { get; set; }

        public string QueryRuleId { get; set; }

        public RefinementResults RefinementResults { get; set; }

        public RelevantResults RelevantResults { get; set; }

        public object SpecialTermResults { get; set; }
    }
}
