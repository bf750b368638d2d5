/*
 * Option categories as a data contract; each EnumMember serializes by its name, and None is the
 * default.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public enum UserOptionCategory
    {
        [EnumMember]
        None,
        [EnumMember]
        Hidden,
        [EnumMember]
        General,
        [EnumMember]
        Advanced,
    }
}
