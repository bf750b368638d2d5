/*
 * Search response whose query property is the object itself. Reading it returns this, and
 * assigning it copies six fields of the given Query into this instance, so a nested query object
 * fills the same fields.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Search {

    public class SearchResults : Query {
        public Query query {
            get => this;
            set {
                ElapsedTime = value.ElapsedTime;
                PrimaryQueryResult = value.PrimaryQueryResult;
                Properties = value.Properties;
                SecondaryQueryResults = value.SecondaryQueryResults;
                SpellingSuggestion = value.SpellingSuggestion;
                TriggeredRules = value.TriggeredRules;
            }
        }
    }
}
