/*
 * Search query response: elapsed time, primary and secondary results, triggered rules, spelling
 * suggestion and a property list.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {
    public class Query : RestObject {
        public int ElapsedTime { get; set; }

        public PrimaryQueryResult PrimaryQueryResult { get; set; }

        public SearchResultProperties Properties { get; set; }

        public SearchResultObjects SecondaryQueryResults { get; set; }

        public string SpellingSuggestion { get; set; }

        public SearchResultObjects TriggeredRules { get; set; }
    }
}
