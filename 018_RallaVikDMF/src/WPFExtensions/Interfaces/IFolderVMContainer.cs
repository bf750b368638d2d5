/*
 * Notifies a container that a folder URL changed from one value to another.
 */
namespace RallaVik.DMF.WPFExtensions.Interfaces
{
    public interface IFolderVMContainer
    {
        void HandleFolderUrlChange(string fromUrl, string toUrl);
    }
}
