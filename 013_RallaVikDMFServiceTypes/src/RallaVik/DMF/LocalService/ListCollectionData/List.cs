  /*
   * Data contract for one list as returned in a list collection response. It carries the root
   * folder, template and base type numbers, the default view address, the description, the
   * versioning, moderation, checkout and folder creation switches, the id and the title. Every
   * member is a data member and is matched by its property name.
   */
  using System.Runtime.Serialization;

  namespace RallaVik.DMF.LocalService.ListCollectionData
  {
      [DataContract]
      public class List
      {
          [DataMember]
          public Rootfolder RootFolder { get; set; }
          [DataMember]
          public int BaseTemplate { get; set; }
          [DataMember]
          public int BaseType { get; set; }
          [DataMember]
          public string DefaultViewUrl { get; set; }
          [DataMember]
          public string Description { get; set; }
          [DataMember]
          public bool EnableFolderCreation { get; set; }
          [DataMember]
          public bool EnableMinorVersions { get; set; }
          [DataMember]
          public bool EnableModeration { get; set; }
          [DataMember]
          public bool EnableVersioning { get; set; }
          [DataMember]
          public bool ForceCheckout { get; set; }
          [DataMember]
          public string Id { get; set; }
          [DataMember]
          public string Title { get; set; }
      }
  }
