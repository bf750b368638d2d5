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
        /// <summary>
        /// The settable paths and rule name describe where the matched item is saved and which rule
        /// produced the match.
        /// </summary>
        string SavePath { get; set; }
        string SaveWebAppPath { get; set; }
        string UrlToSearch { get; set; }
        string RuleName { get; set; }
        /// <summary>
        /// The property match tied to the save path for this rule.
        /// </summary>
        ISavePathProperty SavePathProperty { get; set; }
    }
}
