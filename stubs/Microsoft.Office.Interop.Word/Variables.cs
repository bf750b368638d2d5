// Stand-in for Microsoft.Office.Interop.Word.Variable and Variables (Word interop, not served here).
using System.Collections;

namespace Microsoft.Office.Interop.Word
{
    public interface Variable
    {
        Application Application { get; }
        int Creator { get; }
        int Index { get; }
        string Name { get; }
        object Parent { get; }
        string Value { get; set; }
    }

    public interface Variables : IEnumerable
    {
        Application Application { get; }
        int Count { get; }
        int Creator { get; }
        object Parent { get; }
    }
}
