  /*
   * Accepts either of two response shapes for a list collection: a top-level value array, or a d
   * wrapper holding results. Lists returns whichever is present.
   */
  using System.Runtime.Serialization;

  namespace RallaVik.DMF.LocalService.ListCollectionData
  {
      [DataContract]
      public class Rootobject
      {
          [DataMember]
          private List[] value { get; set; }

          private List[] lists 
          { 
              get
              { 
                  // Prefers value. If value is null, d must be present, otherwise d.Lists throws.
                  return this.value ?? d.Lists;
              }
          }

          [DataMember(Name = "d")]
          private D d { get; set; }

          public List[] Lists { get { return this.lists; } }
      }
  }
