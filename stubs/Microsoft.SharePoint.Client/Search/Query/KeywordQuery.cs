// Stand-in for Microsoft.SharePoint.Client.Search.Query (SharePoint CSOM search, not served here). A query is answered
// from the farm the context works on (the in-memory farm, or the server's site collections it read): its sites, webs,
// lists, folders and files are matched against the query text (FarmSearch) and the relevant-results table holds the
// matches in the query's page, with the selected properties.
using System.Collections.Generic;
using System.Linq;

namespace Microsoft.SharePoint.Client.Search.Query
{
    public class KeywordQuery : ClientObject
    {
        public KeywordQuery(ClientRuntimeContext context) : base(context)
        {
        }

        public string QueryText { get; set; }

        public StringCollection SelectProperties { get; } = new StringCollection();

        public StringCollection RefinementFilters { get; } = new StringCollection();

        public int StartRow { get; set; }

        public int RowLimit { get; set; } = 10;

        public bool TrimDuplicates { get; set; } = true;

        public bool EnableStemming { get; set; }

        public bool EnableQueryRules { get; set; } = true;

        public QueryPropertyValues Properties { get; } = new QueryPropertyValues();
    }

    public class StringCollection : List<string>
    {
    }

    public class QueryPropertyValue
    {
        public string StrVal { get; set; }

        public bool BoolVal { get; set; }

        public int QueryPropertyValueTypeIndex { get; set; }
    }

    public class QueryPropertyValues : Dictionary<string, QueryPropertyValue>
    {
        public void SetQueryPropertyValue(string name, QueryPropertyValue val) => this[name] = val;
    }

    public class SearchExecutor : ClientObject
    {
        public SearchExecutor(ClientRuntimeContext context) : base(context)
        {
        }

        public ClientResult<ResultTableCollection> ExecuteQuery(KeywordQuery query)
        {
            List<Dictionary<string, object>> matches = FarmSearch.Documents(InMemoryFarm.SitesOf(Context)).Where(FarmSearch.Matcher(query.QueryText)).ToList();
            ResultTable table = new ResultTable(Context) { TotalRows = matches.Count };
            foreach (Dictionary<string, object> row in matches.Skip(query.StartRow).Take(query.RowLimit))
            {
                row.Remove(FarmSearch.Text);
                foreach (string property in query.SelectProperties.Where(p => !row.ContainsKey(p)))
                {
                    row[property] = null;
                }
                table.ResultRows.Add(row);
            }
            ResultTableCollection tables = new ResultTableCollection(Context);
            tables.AddItem(table);
            return new ClientResult<ResultTableCollection>(tables);
        }
    }

    public class ResultTable : ClientObject
    {
        public ResultTable(ClientRuntimeContext context) : base(context)
        {
        }

        /// <summary>The number of matches, of which ResultRows holds one page.</summary>
        public int TotalRows { get; internal set; }

        public List<IDictionary<string, object>> ResultRows { get; } = new List<IDictionary<string, object>>();
    }

    public class ResultTableCollection : ClientObjectCollection<ResultTable>
    {
        public ResultTableCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
