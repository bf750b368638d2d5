// Stand-in for the Outlook explorer events (Outlook interop, not served here; added for the Outlook add-in, 024):
// ExplorerEvents_10_Event and its delegates. ExplorerClass raises BeforeFolderSwitch and FolderSwitch when its
// CurrentFolder changes, and SelectionChange when its selection is replaced.
namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ExplorerEvents_10_CloseEventHandler();
    public delegate void ExplorerEvents_10_BeforeFolderSwitchEventHandler(object NewFolder, ref bool Cancel);
    public delegate void ExplorerEvents_10_FolderSwitchEventHandler();
    public delegate void ExplorerEvents_10_SelectionChangeEventHandler();

    public interface ExplorerEvents_10_Event
    {
        event ExplorerEvents_10_CloseEventHandler Close;
        event ExplorerEvents_10_BeforeFolderSwitchEventHandler BeforeFolderSwitch;
        event ExplorerEvents_10_FolderSwitchEventHandler FolderSwitch;
        event ExplorerEvents_10_SelectionChangeEventHandler SelectionChange;
    }
}
