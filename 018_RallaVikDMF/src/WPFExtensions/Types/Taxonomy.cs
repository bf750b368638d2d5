using System;
using System.Linq;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Display text of managed-metadata (taxonomy) column values.
    /// </summary>
    public static class Taxonomy
    {
        /// <summary>
        /// "-1;#Sales|0b3e…;#-1;#Europe:France|7c1d…" (or "Sales|0b3e…;Europe:France|7c1d…") → "Sales; France"; with
        /// showPath the whole term path ("Europe:France") is kept. Ids and guids are dropped.
        /// </summary>
        public static string FormatForDisplay(string value, string fieldType, bool showPath)
        {
            if (string.IsNullOrEmpty(value)) return value ?? string.Empty;
            var labels = value.Split(new[] { ";#", ";" }, StringSplitOptions.RemoveEmptyEntries)
                .Where(part => !int.TryParse(part, out _))
                .Select(part => part.Split('|')[0].Trim())
                .Where(label => label.Length > 0)
                .Select(label => showPath ? label : label.Split(':').Last());
            return string.Join("; ", labels);
        }
    }
}
