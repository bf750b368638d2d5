using System.ComponentModel;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Profiling
{
    /// <summary>
    /// Raises PropertyChanged so bound WPF views refresh when the value changes.
    /// </summary>
    [ComVisible(true)]
    [Guid("83921D5A-2080-4D7F-AADF-3A7A03F68209")]
    public interface IFieldValue : INotifyPropertyChanged
    {
        ISPField Field { get; }
    }
}
