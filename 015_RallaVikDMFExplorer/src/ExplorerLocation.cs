using System;

namespace RallaVik.DMF.Explorer
{
    /// <summary>
    /// The location the main window hands its tree: from the start argument or from a message of the protocol handler
    /// (006), which appends "?farmid=&lt;guid&gt;" to the url and sends "processId|sessionId|url". Holds no WPF type.
    /// </summary>
    public static class ExplorerLocation
    {
        private const string FarmIdQuery = "?farmid=";

        /// <summary>The url without its "?farmid=…" suffix; empty for a blank one.</summary>
        public static string FromUrl(string url)
        {
            if (string.IsNullOrWhiteSpace(url))
            {
                return string.Empty;
            }

            url = url.Trim();
            var farmIdPos = url.IndexOf(FarmIdQuery, StringComparison.OrdinalIgnoreCase);
            return farmIdPos < 0 ? url : url.Substring(0, farmIdPos);
        }

        /// <summary>
        /// True, with the location of its url, for a message addressed to this process in this session; false for a
        /// message to another explorer, a malformed one or one without a url.
        /// </summary>
        public static bool TryGetLocationFromMessage(string message, int processId, int sessionId, out string location)
        {
            location = string.Empty;
            var parts = message?.Split(new[] { '|' }, 3);
            if (parts == null || parts.Length != 3
                || !int.TryParse(parts[0], out var messageProcessId) || messageProcessId != processId
                || !int.TryParse(parts[1], out var messageSessionId) || messageSessionId != sessionId)
            {
                return false;
            }

            location = FromUrl(parts[2]);
            return location.Length > 0;
        }
    }
}
