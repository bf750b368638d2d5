using System.Linq;
using System.Text.RegularExpressions;
using RallaVik.DMF.Extensibility.Outlook;
using RallaVik.DMF.LocalService.Service;

namespace RallaVik.DMF.LocalService.Search
{
    /// <summary>The save location of a corporate e-mail filing rule whose save path is a regular expression.</summary>
    internal static class EmailFilingSaveLocationSearch
    {
        /// <summary>
        /// The first site-tree search hit for the rule's search text, on the rule's web application, whose URL the rule's
        /// save path matches; empty when none does.
        /// </summary>
        internal static string GetMatchedUrlFromRegexRule(IMatchedRule matchedRule)
        {
            if (string.IsNullOrEmpty(matchedRule?.SavePath) || string.IsNullOrEmpty(matchedRule.SaveWebAppPath)) return string.Empty;
            var pattern = new Regex(matchedRule.SavePath, RegexOptions.IgnoreCase);
            var results = LocalDMFService.Current.AdvancedSearchSiteTree(matchedRule.SaveWebAppPath, matchedRule.UrlToSearch, 0, out _);
            return results?.Select(result => result.URL).FirstOrDefault(url => url != null && pattern.IsMatch(url)) ?? string.Empty;
        }
    }
}
