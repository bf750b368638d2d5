using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Outlook
{
    /// <summary>
    /// Represents a rule that has been matched for processing
    /// </summary>
    [ComVisible(true)]
    [Guid("E2F2B3FB-E54E-4C8F-B60B-02DC1EFB578D")]
    public interface IMatchedRule
    {
        string SavePath { get; set; }
        string SaveWebAppPath { get; set; }
        string UrlToSearch { get; set; }
        string TrackingTag { get; set; }
        string RuleName { get; set; }
        ISavePathProperty SavePathProperty { get; set; }
    }
}
