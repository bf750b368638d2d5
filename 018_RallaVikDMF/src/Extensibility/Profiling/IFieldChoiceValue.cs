using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    /// <summary>
    /// One choice of a choice, lookup or taxonomy field value.
    /// </summary>
    [ComVisible(true)]
    [Guid("2D18A7E6-C6F7-487F-ADD4-0FD335E41B44")]
    public interface IFieldChoiceValue
    {
        string DisplayName { get; }

        string Id { get; }
    }
}
