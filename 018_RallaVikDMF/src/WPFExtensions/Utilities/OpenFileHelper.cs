namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Holds the file opener (LorneLor.OpenFileHelper, which knows the Office applications), so the programs
    /// that open links (protocol handler, VelriZo) reach it without referring to it.
    /// </summary>
    public static class OpenFileHelper
    {
        public static IOpenFileHelper Current { get; set; }
    }
}
