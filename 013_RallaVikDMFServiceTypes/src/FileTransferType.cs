using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// EnumMember on each value lets the enum cross WCF data contracts.
    /// </summary>
    [DataContract]
    public enum FileTransferType
    {
        [EnumMember]
        Upload = 0,
        [EnumMember]
        Download,
        // the names the local service (023) uses
        Put = Upload,
        FileDownload = Download
    }
}
