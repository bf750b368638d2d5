using System.Linq;
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    /// <summary>
    /// The kind of a server; the registry keeps only its Id, the flags supply the server's
    /// defaults. Wire names as in the clients' service references.
    /// </summary>
    [DataContract]
    public class ServerType
    {
        const int DefaultId = 1;

        static readonly ServerType[] s_types =
        {
            new ServerType(0, "Windows SharePoint Services", "_vti_bin/lornelorservice.asmx", false, false, false, false, false),
            new ServerType(1, "SharePoint Server 2007", "_vti_bin/LorneLorServiceMOSS.asmx", true, false, false, false, false),
            new ServerType(2, "SharePoint Foundation 2010", "_vti_bin/lornelorservice.asmx", false, true, true, false, false),
            new ServerType(3, "SharePoint Server 2010", "_vti_bin/LorneLorServiceMOSS.asmx", true, true, false, false, false),
            new ServerType(4, "SharePoint Server 2013 or later", "_vti_bin/LorneLorServiceMOSS.asmx", true, true, false, false, false),
            new ServerType(5, "SharePoint Online", "LiteServer", false, false, false, true, true),
            new ServerType(6, "Client Side Only", "LiteServer", false, false, false, true, false),
        };

        public ServerType() { }

        ServerType(int id, string title, string servicePath, bool isMoss, bool isServer2010, bool isFoundation2010, bool isLite, bool is365)
        {
            Id = id;
            Title = title;
            defaultServicePath = servicePath;
            IsMoss = isMoss;
            IsServer2010 = isServer2010;
            IsFoundation2010 = isFoundation2010;
            IsLite = isLite;
            Is365 = is365;
        }

        [DataMember] public int Id { get; set; }
        [DataMember] public string Title { get; set; }
        [DataMember] public string defaultServicePath { get; set; }
        [DataMember] public bool IsMoss { get; set; }
        [DataMember] public bool IsServer2010 { get; set; }
        [DataMember] public bool IsFoundation2010 { get; set; }
        [DataMember] public bool IsLite { get; set; }
        [DataMember] public bool Is365 { get; set; }

        /// <summary>
        /// Windows SharePoint Services has no search service to query.
        /// </summary>
        public bool canSearch => IsMoss || IsServer2010 || IsLite;

        /// <summary>
        /// A copy of the type with this Id, or of the default type for an unknown Id.
        /// </summary>
        public static ServerType GetServerType(int id)
        {
            var t = s_types.FirstOrDefault(s => s.Id == id) ?? s_types[DefaultId];
            return new ServerType(t.Id, t.Title, t.defaultServicePath, t.IsMoss, t.IsServer2010, t.IsFoundation2010, t.IsLite, t.Is365);
        }

        public static ServerType DefaultType() => GetServerType(DefaultId);
    }
}
