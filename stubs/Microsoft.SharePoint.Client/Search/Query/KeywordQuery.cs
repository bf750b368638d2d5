// Stand-in for Microsoft.SharePoint.Client.Search.Query (SharePoint CSOM search, not served here). The in-memory farm
// keeps no search index: a query answers one relevant-results table with no rows.
using System.Collections.Generic;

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
            ResultTableCollection tables = new ResultTableCollection(Context);
            tables.AddItem(new ResultTable(Context));
            return new ClientResult<ResultTableCollection>(tables);
        }
    }

    public class ResultTable : ClientObject
    {
        public ResultTable(ClientRuntimeContext context) : base(context)
        {
        }

        public int TotalRows => ResultRows.Count;

        public List<IDictionary<string, object>> ResultRows { get; } = new List<IDictionary<string, object>>();
    }

    public class ResultTableCollection : ClientObjectCollection<ResultTable>
    {
        public ResultTableCollection(ClientRuntimeContext context) : base(context)
        {
        }
    }
}
