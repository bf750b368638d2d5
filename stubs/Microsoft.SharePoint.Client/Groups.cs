// Stand-in for Microsoft.SharePoint.Client.Group(Collection) (SharePoint CSOM, not served here). The in-memory farm
// holds no SharePoint groups: a group asked for by name is not found.
namespace Microsoft.SharePoint.Client
{
    public class Group : ClientObject
    {
        public Group(ClientRuntimeContext context) : base(context)
        {
        }

        public int Id { get; internal set; }

        public string Title { get; set; }
    }

    public class GroupCollection : ClientObjectCollection<Group>
    {
        public GroupCollection(ClientRuntimeContext context) : base(context)
        {
        }

        public Group GetByName(string name)
        {
            InMemoryFarm.Fail("Group cannot be found.");
            return new Group(Context) { Missing = true, Title = name };
        }
    }
}
