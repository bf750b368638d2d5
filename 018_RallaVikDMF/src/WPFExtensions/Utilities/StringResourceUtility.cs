using System;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>Tests on the message text of SharePoint errors.</summary>
    public static class StringResourceUtility
    {
        /// <summary>
        /// True when the text tells of SharePoint's list view threshold (SPQueryThrottledException, code 0x80070024).
        /// </summary>
        public static bool IsListViewThresholdException(string message) =>
            !string.IsNullOrEmpty(message)
            && (message.IndexOf("list view threshold", StringComparison.OrdinalIgnoreCase) >= 0
                || message.IndexOf("SPQueryThrottledException", StringComparison.OrdinalIgnoreCase) >= 0
                || message.IndexOf("-2147024860", StringComparison.Ordinal) >= 0);
    }
}
