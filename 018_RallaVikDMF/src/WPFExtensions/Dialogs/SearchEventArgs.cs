/*
 * Carries the parameters of one search request: the target server, the query text, whether
 * libraries are included, and the row to start from.
 */
using System;

namespace RallaVik.DMF.WPFExtensions.Dialogs;

public class SearchEventArgs
{
    public string Server { get; set; }
    public string QueryText { get; set; }
    public bool IncludeLibs { get; set; }
    public Int32 StartRow { get; set; }

    /// <summary>
    /// StartRow keeps its default of 0 here.
    /// </summary>
    public SearchEventArgs(string server, string queryText, bool includeLibs)
    {
        Server = server;
        QueryText = queryText;
        IncludeLibs = includeLibs;
    }

    public SearchEventArgs(string server, string queryText, bool includeLibs, int startRow)
    {
        Server = server;
        QueryText = queryText;
        IncludeLibs = includeLibs;
        StartRow = startRow;
    }
}
