using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.PushFavorites
{
    /// <summary>
    /// Represents a group of favorites which can have a name and contain favorites.
    /// </summary>
    [ComVisible(true)]
    [Guid("F2DE2943-A073-4341-84A8-DED4A0353FDD")]
    public interface IGroup
    {
        /// <summary>
        /// Display name of the group; the interface itself exposes no favorites.
        /// </summary>
        string Name { get; set; }
    }
}
