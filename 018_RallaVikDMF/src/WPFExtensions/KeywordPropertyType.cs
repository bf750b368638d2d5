using System.Linq;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Defines the types of keyword-based properties that can be processed from email metadata.
    /// </summary>
    public enum KeywordPropertyType
    {
        /// <summary>
        /// Email subject line keywords - extracted from email subject text.
        /// </summary>
        Subject,
        
        /// <summary>
        /// Sender keywords - extracted from from address and display name.
        /// </summary>
        From,
        
        /// <summary>
        /// Recipient keywords - extracted from to address and display name.
        /// </summary>
        To
    }
}
