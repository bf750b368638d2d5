using System.Runtime.InteropServices;
using System.Windows;

namespace RallaVik.DMF.Extensibility.Email
{
    /// <summary>
    /// Handles what is dropped on the add-in's drop zone.
    /// </summary>
    [ComVisible(true)]
    [Guid("23CF8D8E-AF64-439A-A0B9-221C31ED297D")]
    public interface IDropZoneHandler
    {
        void OnDrop(IDmfOutlookAddIn dmfAddin, DragEventArgs e);
    }
}
