/*
 * Pairs a list of site search results with a separate total row count; Results can be set only
 * through the constructor.
 */
using System;
using System.Collections.Generic;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;

namespace RallaVik.DMF.WPFExtensions.Dialogs;

public class SearchResults
{
    public List<SiteSearchResult> Results { get; private set; }
    public Int32 TotalRows { get; set; }

    public SearchResults(List<SiteSearchResult> results, Int32 totalRows)
    {
        Results = results;
        TotalRows = totalRows;
    }
}
