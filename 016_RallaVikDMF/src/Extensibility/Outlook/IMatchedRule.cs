namespace RallaVik.DMF.Extensibility.Outlook
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Hidden from COM; describes where a matched rule saves an item and how it is tagged.
    /// </summary>
    [ComVisible(false)]
    [Guid("E2F2B3FB-E54E-4C8F-B60B-02DC1EFB578D")]
    public interface IMatchedRule
    {
        #region Public Properties
        /// <summary>
        ///     Destination path for the save. 
        /// </summary>        
        string SavePath { get; set; }

        /// <summary>
        ///     Destination path for the save for Web App.
        /// </summary>        
        string SaveWebAppPath { get; set; }

        /// <summary>
        ///     URL to search.
        /// </summary>        
        string UrlToSearch { get; set; }

        /// <summary>
        ///     Tracking tag.
        /// </summary>        
        string TrackingTag { get; set; }

        /// <summary>
        ///     Rule's name
        /// </summary>        
        string RuleName { get; set; }

        #endregion
    }
}
