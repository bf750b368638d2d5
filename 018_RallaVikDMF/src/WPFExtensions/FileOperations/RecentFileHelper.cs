/*
 * Forwards adding or deleting a recent-file entry to the local service through the no-callback
 * client's RunOnChannel; neither method returns a result.
 */
using System.ServiceModel;
using RallaVik.DMF.ServiceProxy;
using RallaVik.DMF.Types;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions.FileOperations;

public class RecentFileHelper
{
    public static void AddRecentFile(RecentFileItem newRecent)
    {
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.AddRecentFile(newRecent));
    }

    public static void DeleteRecentFile(RecentFileItem deletedRecent)
    {
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(proxy => proxy.DeleteRecentFile(deletedRecent));
    }
}
