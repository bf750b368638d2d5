/*
 * List item shape: two ID casings, a unique GUID, content type, file or folder, object kind and
 * parent list.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    public interface IListItem
    {
        int Id { get; set; }
        int ID { get; set; }
        System.Guid UniqueId { get; set; }
        string ContentTypeId { get; set; }
        File File { get; set; }
        Folder Folder { get; set; }
        FSObjType FSObjType { get; set; }
        List ParentList { get; set; }
    }
}
