/*
 * Describes a timeout fault as a data contract holding a message, a URL and a count.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes.DataContracts
{
    [DataContract]
    public class WebTimeOutFault
    {
        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public string Url { get; set; }

        [DataMember]
        public int Count { get; set; }

        public WebTimeOutFault(string message, string url, int count)
        {
            Message = message;
            Url = url;
            Count = count;
        }

        /// <summary>
        /// Leaves Count at its default of 0, so a receiver can't tell this apart from an explicit
        /// count of zero.
        /// </summary>
        public WebTimeOutFault(string message, string url)
        {
            Message = message;
            Url = url;
        }
    }
}
