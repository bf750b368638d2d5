/*
 * Describes a matched save-path property as three settable strings, an object type, an internal
 * name and a value, visible to COM.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    /// <summary>
    /// Represents a SavePath property match
    /// </summary>
    [ComVisible(true)]
    [Guid("ED35FA50-6564-46CE-A746-45344C2B4C19")]
    public interface ISavePathProperty
    {
        string ObjectType { get; set; }
        string InternalName { get; set; }
        string Value { get; set; }
    }
}
