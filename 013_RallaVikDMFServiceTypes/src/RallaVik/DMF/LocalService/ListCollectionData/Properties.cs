  /*
   * Property bag of a root folder; the member name is kept exactly as it appears in the response.
   */
  namespace RallaVik.DMF.LocalService.ListCollectionData
  {
      public class Properties
      {
          public int vti_x005f_foldersubfolderitemcount { get; set; }
      }
  }
