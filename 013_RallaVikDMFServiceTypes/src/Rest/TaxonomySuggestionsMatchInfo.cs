/*
 * Options for a taxonomy term suggestion request. ToString serializes them to compact JSON using
 * the member names as written and leaving out nulls.
 */
using Newtonsoft.Json;
using System;

namespace  RallaVik.DMF.ServiceTypes.Rest {
  
    public class TaxonomySuggestionsMatchInfo {

        /// <summary>
        /// Keyword mode (true) turns on isSpanTermSets and isAddTerms and clears excludeKeyword,
        /// and false does the reverse. All other flags start false and every Guid starts as
        /// Guid.Empty.
        /// </summary>
        public TaxonomySuggestionsMatchInfo(bool isKeyword) {
            this.isSpanTermSets = isKeyword;
            this.isAddTerms = isKeyword;
            this.excludeKeyword = !isKeyword;
        }

        public bool isSpanTermStores { get; set; }
        public bool isSpanTermSets { get; set; }
        public bool isIncludeUnavailable { get; set; }
        public bool isIncludeDeprecated { get; set; }
        public bool isAddTerms { get; set; }
        public bool isIncludePathData { get; set; }
        public bool excludeKeyword { get; set; }
        public string start { get; set; } = string.Empty;
        public int lcid { get; set; } = 1033;
        public Guid sspList { get; set; } = Guid.Empty;
        public Guid termSetList { get; set; } = Guid.Empty;
        public Guid anchorId { get; set; } = Guid.Empty;
        public Guid excludedTermset { get; set; } = Guid.Empty;

        public override string ToString() {
            var settings = new JsonSerializerSettings {
                NullValueHandling = NullValueHandling.Ignore
            };
            return JsonConvert.SerializeObject(this, Formatting.None, settings);
        }
    }
}
