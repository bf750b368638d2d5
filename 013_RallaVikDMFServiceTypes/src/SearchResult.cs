  /*
   * One search hit: title, path, the search location's relative address, and the result type.
   */
  namespace RallaVik.DMF.ServiceTypes
  {
      public class SearchResult
      {
          public string Title { get; set; }
          public string Path { get; set; }
          public string SearchLocationRelativeUrl { get; set; }
          public SearchResultType ResultType { get; set; }
      }
  }
