/*
 * Pairs an error message with the URL it concerns; both are data members, so serialization keeps
 * each when the fault is sent.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes.DataContracts
{
    [DataContract]
    public class InvalidServerFault
    {
        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public string Url { get; set; }

        public InvalidServerFault(string message, string url)
        {
            Message = message;
            Url = url;
        }
    }
}
