using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.ProtocolHandler
{
    public partial class App
    {
        /// <summary>Files are opened through LorneLor's OpenFileHelper (025), which knows the Office applications.</summary>
        public App()
        {
            OpenFileHelper.Current = new LorneLor.OpenFileHelper();
        }
    }
}
