/*
 * Read-only traits of one kind of server: an id, a title, a search switch, a default service path
 * and four edition flags.
 */
namespace RallaVik.DMF.Interop.Types
{
    public interface IServerType
    {
        bool canSearch { get; }
        string defaultServicePath { get; }
        int Id { get; }
        bool IsFoundation2010 { get; }
        bool IsLite { get; }
        bool IsMoss { get; }
        bool IsServer2010 { get; }
        string Title { get; }
    }
}
