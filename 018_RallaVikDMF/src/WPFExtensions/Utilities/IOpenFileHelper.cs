/*
 * Opens files by URL or by file item, read-only or editable, with separate methods for shared
 * items. Every method returns a Task to await.
 */
using System.Runtime.InteropServices.ComTypes;
using System.Threading.Tasks;

using RallaVik.DMF.WPFExtensions.Controls;
using RallaVik.DMF.WPFExtensions.Windows.Dialogs;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    public interface IOpenFileHelper
    {
        Task OpenReadOnlyAsync(string url);
        Task OpenReadOnlyAsync(Types.SPFileItem item);
        Task OpenAsync(string url);
        Task OpenAsync(Types.SPFileItem item, bool openAsReadonly);
        Task OpenSharedItemReadOnlyAsync(string url);
        Task OpenSharedItemAsync(string url);
    }
}
