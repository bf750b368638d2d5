using System.ComponentModel;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Defines a server being managed by DMF.
    /// </summary>
    [ComVisible(true)]
    [Guid("1D65C72D-5950-4971-BCC5-7EEE76E0B62A")]
    public interface IServer : INotifyPropertyChanged
    {
        /// <summary>
        /// The server's root address, exposed to COM clients.
        /// </summary>
        System.Uri Path { get; }
    }
}
