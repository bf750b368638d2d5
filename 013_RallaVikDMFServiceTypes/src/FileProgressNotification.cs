  /*
   * Reports how far one file transfer has got: which transfer by Guid, the file path, a
   * percentage, the size and the transfer type. The parameterless constructor lets a serializer
   * create an empty instance before filling its data members.
   */
  using System.Runtime.Serialization;

  namespace RallaVik.DMF.ServiceTypes
  {
      [DataContract]
      public class FileProgressNotification
      {
          public FileProgressNotification() { }

          public FileProgressNotification(System.Guid id, string filepath, long percent, long size, FileTransferType type)
              : this()
          {
              this.id = id;
              this.FilePath = filepath;
              this.Percent = percent;
              this.Size = size;
              this.TransferType = type;
          }

          /// <summary>
          /// With no Name on the attribute, the member is serialized under its property name, so it
          /// goes out as lowercase "id".
          /// </summary>
          [DataMember]
          public System.Guid id { get; set; }
          [DataMember]
          public string FilePath{ get; set; }
          [DataMember]
          public long Percent { get; set; }
          [DataMember]
          public long Size { get; set; }
          [DataMember]
          public FileTransferType TransferType { get; set; }
      }

  }
