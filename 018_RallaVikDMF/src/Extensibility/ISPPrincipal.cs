using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Represents a SharePoint user or group.
    /// </summary>
    [ComVisible(true)]
    [Guid("5F0C0887-A75B-46CE-8DE4-57D1A9EBB19E")]
    public interface ISPPrincipal
    {
        string Department { get; }

        string DisplayName { get; }

        string Email { get; }

        int Id { get; }

        bool IsGroup { get; }

        string JobTitle { get; }

        string LoginName { get; }

        string Name { get; }
    }
}
