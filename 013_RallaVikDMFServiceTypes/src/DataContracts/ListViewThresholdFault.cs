/*
 * Holds a message and a URL as data members, so a serialized fault keeps both values for the
 * receiving side.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes.DataContracts
{
    [DataContract]
    public class ListViewThresholdFault
    {
        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public string Url { get; set; }

        public ListViewThresholdFault(string message, string url)
        {
            Message = message;
            Url = url;
        }
    }
}
