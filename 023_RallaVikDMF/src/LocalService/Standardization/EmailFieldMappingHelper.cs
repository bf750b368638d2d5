using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using RallaVik.DMF.ServiceTypes;

namespace RallaVik.DMF.LocalService.Standardization
{
    /// <summary>The e-mail columns configured beyond the default mapping (FieldMapping.GetDefaultMapping).</summary>
    internal static class EmailFieldMappingHelper
    {
        /// <summary>
        /// The custom property → column mapping; this version holds no custom mapping, so it is empty, with no custom
        /// setting and no licence error.
        /// </summary>
        internal static IList<FieldMapping> LoadFieldMapping(out bool hasCustomSetting, out bool licenseError)
        {
            hasCustomSetting = false;
            licenseError = false;
            return new List<FieldMapping>();
        }
    }

    /// <summary>The e-mail file name from the user's format ("[SenderName]_[SentOn]_[Subject_First20]").</summary>
    internal static class ClsOutlookExplorerExtension
    {
        private static readonly Regex s_token = new Regex(@"\[(\w+?)(?:_First(\d+))?\]");

        /// <summary>Each [Property] becomes the e-mail's property value, [Property_FirstN] its first N characters; unknown ones become empty.</summary>
        internal static string GetFormattedFilenameFromEmailProperties(string format, IReadOnlyDictionary<string, object> emailProperties) =>
            s_token.Replace(format ?? string.Empty, match =>
            {
                emailProperties.TryGetValue(match.Groups[1].Value, out var value);
                var text = value is DateTime date ? date.ToString("yyyy-MM-dd HHmm") : Convert.ToString(value) ?? string.Empty;
                return match.Groups[2].Success ? new string(text.Take(int.Parse(match.Groups[2].Value)).ToArray()) : text;
            }).Trim();
    }
}
