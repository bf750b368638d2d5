  /*
   * Data contract for a list's root folder: its server-relative address and property bag.
   */
  using System.Runtime.Serialization;

  namespace RallaVik.DMF.LocalService.ListCollectionData
  {
      [DataContract]
      public class Rootfolder
      {
          [DataMember]
          public Properties Properties { get; set; }
          [DataMember]
          public string ServerRelativeUrl { get; set; }
      }
  }
