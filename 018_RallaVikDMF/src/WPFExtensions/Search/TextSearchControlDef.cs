/*
 * Turns a free-text search box value into query fragments. The value is split into space-separated
 * words. ToSQL builds a SQL WHERE fragment: with a FreeText predicate it combines FreeText terms
 * according to MatchType, and otherwise it tests each word against the field named Name. ToKeyword
 * builds the same choice in a keyword syntax. MatchType starts as AllText.
 */
using System;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.WPFExtensions.Search
{
    public class TextSearchControlDef : SearchControlDefinition<string>
    {
        public TextSearchControlDef()
        {
            MatchType = "AllText";
        }

        /// <summary>
        /// Splits a search query on text fields
        /// For example this query about the author, field on the SearchResultItem:   John J
        /// would result in:   (author LIKE '%John%' AND author LIKE '%J%')
        /// </summary>
        protected virtual string breakDownQueryFieldName(string fieldName, string[] stringArray, string oper)
        {
            var whereClause = "";
            // The oper argument is overwritten, so words are always joined with AND.
            oper = "AND";
            bool first = true;
            // Any predicate other than Like, null included, produces CONTAINS clauses.
            bool doLike = SearchPredicate != null && SearchPredicate.Equals("Like", StringComparison.InvariantCultureIgnoreCase);
            foreach(string s in stringArray)    
            {
                if (first)
                    whereClause += " ";
                else
                    whereClause += " " + oper + " ";

                string clause = string.Empty;
                if (doLike)
                {
                    // Example with fieldName author, words John and J, and the Like predicate: (
                    // "author" LIKE '%John%' AND "author" LIKE '%J%').
                    clause += "\"" + fieldName + "\"" + " LIKE '%" + s + "%'";
                }
                else
                {
                    clause = "CONTAINS(" + fieldName + ", '\"" + s + "\"')";
                }
                
                whereClause += clause;
                first = false;
            }
            whereClause = " (" + whereClause + ")";
            return whereClause;
        }

        private string breakDownQueryFreeText(string[] s, string oper)
        {
            return breakDownQueryFreeText(s, oper, "");
        }

        /// <summary>
        /// oper2 goes before the first term and oper before each later one. For example, none with
        /// words a and b gives ( NOT FreeText('a') AND NOT FreeText('b')).
        /// </summary>
        private string breakDownQueryFreeText(string[] s, string oper, string oper2)
        {
            var whereClause = "";
            bool first = true;
            foreach(string x in s)
            {
                if (!first)
                    whereClause += " " + oper;
                else
                    whereClause += " " + oper2;
                whereClause += " FreeText('" + x + "')";
                first = false;
            }
            whereClause = " (" + whereClause + ")";
            return whereClause;
        }
    
        public override string ToSQL()
        {
            if (String.IsNullOrEmpty(Value))
                return "";
            // Doubling single quotes lets each word sit inside the quoted SQL literals built
            // below; ToKeyword does not do this.
            string val = Value.Replace("'", "''");

            string[] stringArray = val.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            // Reached when Value holds only spaces.
            if (stringArray.Length == 0)
                return "";

            if (SearchPredicate != null && SearchPredicate.Equals("FreeText", StringComparison.InvariantCultureIgnoreCase))
            {
                // MatchType is compared case-insensitively; any other value throws.
                switch (MatchType.ToLower())
                {
                    case "alltext":
                        return breakDownQueryFreeText(stringArray, "AND");
                    case "exact":
                        // Exact is not split: the whole escaped value, spaces included, becomes
                        // one quoted FreeText phrase.
                        return " FreeText('\"".ToString() + val + "\"')";
                    case "anytext":
                        return breakDownQueryFreeText(stringArray, "OR");
                    case "none":
                        return breakDownQueryFreeText(stringArray, "AND NOT", "NOT");
                    default:
                        throw new Exception(MatchType + "is not a valid MatchType.");
                }
            }
            else
            {
                // Every predicate except FreeText, null included, takes this path.
                var fieldName = Name;
                return breakDownQueryFieldName(fieldName, stringArray, "AND");
            }
        }

        public override string ToKeyword()
        {
            if (String.IsNullOrEmpty(Value))
                return "";
            string val = Value;

            if (SearchPredicate != null && SearchPredicate.Equals("FreeText", StringComparison.InvariantCultureIgnoreCase))
            {
                switch (MatchType.ToLower())
                {
                    case "alltext":
                        // Here the raw value, unsplit and unescaped, is wrapped as a whole.
                        return " ALL(" + val + ") ";
                    case "exact":
                        return " \"" + val + "\" ";
                    case "anytext":
                        return "ANY(" + val + ") ";
                    case "none":
                        return "NONE(" + val + ") ";
                    default:
                        throw new Exception(MatchType + "is not a valid MatchType.");
                }
            }
            else
            {
                var opr = " AND ";

                string[] stringArray = val.Split(new char[] { ' ' },StringSplitOptions.RemoveEmptyEntries);
                if (stringArray.Length == 0)
                    return "";

                var whereClause = "";
                var fieldName = Name;
                foreach (string s in stringArray)
                {
                    // Each word is prefixed with " AND name:", so the string always starts with a
                    // surplus separator.
                    whereClause += opr + fieldName + ":" + s;
                }

                // Strips that leading separator. For example, Name author with value "John J"
                // gives (author:John AND author:J) with a space on each side.
                whereClause = whereClause.Substring(opr.Length).Trim();
                whereClause = " (" + whereClause + ") ";

                return whereClause;
            }
        }

        public override string ValueToString()
        {
            // A null value is reported as an empty string.
            return Value ?? "";
        }

        public override void SetDefaultValue(string value)
        {
            this.Value = value;
        }

        public override void Reset()
        {
            this.Value = string.Empty;
        }
    }
}
