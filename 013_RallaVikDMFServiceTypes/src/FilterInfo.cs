  /*
   * Filter and sort settings for one web; IsFlatView is nullable, so it can also be left unset.
   */
  namespace RallaVik.DMF.ServiceTypes
  {
      public class FilterInfo
      {
          public string WebUrl { get; set; }

          public string OrderBy { get; set; }

          public bool SortAscending { get; set; }

          public bool? IsFlatView { get; set; }

          public bool HasNavigationTerm { get; set; }
      }
  }
