  /*
   * Matches the "d" wrapper of a verbose OData list response, whose "results" array holds the
   * lists.
   */
  using System.Runtime.Serialization;

  namespace RallaVik.DMF.LocalService.ListCollectionData
  {
      [DataContract]
      public class D
      {
          [DataMember(Name = "results")]
          public List[] Lists { get; set; }
      }
  }
