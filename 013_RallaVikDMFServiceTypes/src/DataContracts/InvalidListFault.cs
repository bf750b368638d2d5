/*
 * Carries a fault's message and the URL it concerns as a data contract, so both fields are
 * serialized with the fault.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes.DataContracts
{
    [DataContract]
    public class InvalidListFault
    {
        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public string Url { get; set; }

        public InvalidListFault(string message, string url)
        {
            Message = message;
            Url = url;
        }
    }
}
