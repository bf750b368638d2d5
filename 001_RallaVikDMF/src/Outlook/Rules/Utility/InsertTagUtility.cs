/*
 * Decides whether a selected location fits a tag-inserting filing rule and, if so, builds the tag
 * text to insert. Each enabled rule with AllowInsertingTag is tried in list order, and the first
 * match wins. A rule's Subject keywords are a regex with named groups such as (?<client>\d+). The
 * groups are extracted and their values found, either in the location's path segment by segment
 * against the rule's SavePath or, for corporate rules with a SavePathProperty, in a title picked
 * from the location. The values are then written back into the keywords to form the tag. No state
 * is kept between calls.
 */
using RallaVik.DMF.Extensibility;

using RallaVik.DMF.Extensibility.Outlook;

using System;

using System.Collections.Generic;

using System.Linq;

using System.Text.RegularExpressions;



namespace RallaVik.DMF.Outlook.Rules.Utility

{

    public static class InsertTagUtility

    {



        /// <summary>
        /// Returns true with the tag and rule of the first rule that matches; otherwise false, an
        /// empty tag and a null rule. A rule without non-empty Subject keywords is skipped. A
        /// corporate rule with a SavePathProperty is judged only by the title route; if that fails
        /// the loop moves on and does not fall back to the path route.
        /// </summary>
        public static bool IsLocationValidForCorporateEmailFiling(ISPLocation location, IWorkflowRules workflowRules, out string filingTag, out IWorkflowRule matchingRule)

        {

            filingTag = string.Empty;

            matchingRule = null;



            foreach (var currentRule in workflowRules.Rules.Where(RuleAllowsInsertingTags))

            {

                if (!TryGetSubjectKeywords(currentRule, out string subjectKeywords))

                {

                    continue;

                }



                if (currentRule is CorporateWorkflowRule corporateWorkflowRule && corporateWorkflowRule.SavePathProperty != null)

                {

                    if (!DoesLocationMatchSavePathProperty(location, corporateWorkflowRule, out string titleToMatch))

                    {

                        continue;

                    }



                    var namedGroupToRegexMapping = CreateNamedGroupToRegexMappingForRuleKeywords(subjectKeywords);



                    // Null means the keywords failed to parse as a regex, so the rule cannot
                    // match.
                    if (namedGroupToRegexMapping == null || !DoesSelectedTitleMatchCurrentRule(titleToMatch, namedGroupToRegexMapping, out var namedGroupToMatchedValueMapping))

                    {

                        continue;

                    }



                    SetFilingTagAndMatchingRule(subjectKeywords, namedGroupToMatchedValueMapping, currentRule, out filingTag, out matchingRule);



                    return true;

                }

                else if (DoesSelectedPathMatchSpecifiedSavePath(location.Path, currentRule, subjectKeywords, out var namedGroupToMatchedValueMapping))

                {

                    SetFilingTagAndMatchingRule(subjectKeywords, namedGroupToMatchedValueMapping, currentRule, out filingTag, out matchingRule);



                    return true;

                }

            }



            return false;

        }



        private static bool RuleAllowsInsertingTags(IWorkflowRule r)

        {

            return r.RuleEnabled && r.AllowInsertingTag;

        }



        private static bool TryGetSubjectKeywords(IWorkflowRule rule, out string subjectKeywords)

        {

            // Only the first expression on the Subject property counts; the name test is
            // case-sensitive, and null keywords or no such expression give false.
            subjectKeywords = rule.Expressions.FirstOrDefault((IWorkflowExpression x) => x.MailProperty.PropertyName == "Subject")?.Keywords;



            return !string.IsNullOrEmpty(subjectKeywords);

        }



        private static void SetFilingTagAndMatchingRule(string subjectKeywords, Dictionary<string, string> namedGroupToMatchedValueMapping, IWorkflowRule rule, out string filingTag, out IWorkflowRule matchingRule)

        {

            filingTag = CreateEmailFilingTag(subjectKeywords, namedGroupToMatchedValueMapping);

            matchingRule = rule;

        }



        /// <summary>
        /// Splits the rule's SavePath on '/' while keeping escaped '\/' inside a segment, and
        /// splits the selected path plainly; both must have the same number of non-empty segments
        /// before any regex work. Example: SavePath 'sites/Clients/&lt;client&gt;' and path
        /// 'sites/clients/1234' both give three segments.
        /// </summary>
        private static bool DoesSelectedPathMatchSpecifiedSavePath(string selectedPath, IWorkflowRule rule, string subjectKeywords, out Dictionary<string, string> namedGroupToMatchedValueMapping)

        {

            string[] pathDelimiter = new[] { "/" };

            string[] currentRuleSavePathSegments = PathUtility.GetSavePathSegments(rule.SavePath, pathDelimiter, StringSplitOptions.RemoveEmptyEntries);

            string[] selectedPathSegments = selectedPath.Split(pathDelimiter, StringSplitOptions.RemoveEmptyEntries);

            if (currentRuleSavePathSegments.Length != selectedPathSegments.Length)

            {

                namedGroupToMatchedValueMapping = null;

                return false;

            }



            var namedGroupToRegexMapping = CreateNamedGroupToRegexMappingForRuleKeywords(subjectKeywords);

            if (namedGroupToRegexMapping == null)

            {

                namedGroupToMatchedValueMapping = null;

                return false;

            }



            return DoesSelectedPathMatchCurrentRule(currentRuleSavePathSegments, selectedPathSegments, namedGroupToRegexMapping, out namedGroupToMatchedValueMapping);

        }



        /// <summary>
        /// Walks the segments pairwise. Equal text, ignoring case, passes; otherwise each
        /// &lt;name&gt; in the rule segment becomes a named regex group that must match the whole
        /// selected segment. Example with client = \d+: '&lt;client&gt;' becomes
        /// (?&lt;client&gt;\d+), matches '1234', and client maps to '1234'. The caller guarantees
        /// equal segment counts.
        /// </summary>
        private static bool DoesSelectedPathMatchCurrentRule(IReadOnlyList<string> savePathSegments, IReadOnlyList<string> selectedPathSegments, Dictionary<string, string> namedGroupToRegexMapping, out Dictionary<string, string> namedGroupToMatchedValueMapping)

        {

            // Starts as a copy of the regexes, so a group that is never captured still holds its
            // regex text, which the final check detects.
            namedGroupToMatchedValueMapping = new Dictionary<string, string>(namedGroupToRegexMapping);



            try

            {

                for (int i = 0; i < savePathSegments.Count; i++)

                {

                    if (savePathSegments[i].Equals(selectedPathSegments[i], StringComparison.InvariantCultureIgnoreCase))

                    {

                        continue;

                    }



                    // Uses the matched-value map, so a group already captured in an earlier
                    // segment is inserted as its captured value, and a later segment must repeat
                    // that value.
                    string regexFromSavePath = ReplaceNamedGroupInSavePathWithCorrespondingRegex(savePathSegments[i], namedGroupToMatchedValueMapping);



                    Match regexMatch = Regex.Match(selectedPathSegments[i], regexFromSavePath);



                    // Regex.Match finds the first match anywhere, so comparing its Value with the
                    // segment requires the whole segment to match: \d+ on 'ab12' finds '12' and
                    // fails.
                    if (!regexMatch.Success || regexMatch.Value != selectedPathSegments[i])

                    {

                        return false;

                    }



                    MapNamedGroupToMatchedValue(namedGroupToRegexMapping, namedGroupToMatchedValueMapping, regexMatch);

                }



                // True only if no group value still equals a regex, that is, every group was
                // captured somewhere along the path.
                return !namedGroupToRegexMapping.Values.Intersect(namedGroupToMatchedValueMapping.Values).Any();

            }

            catch (Exception)

            {

                // A pattern that fails to build or times out counts as no match.
                return false;

            }

        }



        /// <summary>
        /// Title route: each group's regex is searched anywhere in the title, unanchored, and the
        /// first hit is taken. Example: title 'Client 1234 Files' with client = \d+ maps client to
        /// '1234'; any group without a hit makes the title fail.
        /// </summary>
        private static bool DoesSelectedTitleMatchCurrentRule(string title, Dictionary<string, string> namedGroupToRegexMapping, out Dictionary<string, string> namedGroupToMatchedValueMapping)

        {

            namedGroupToMatchedValueMapping = new Dictionary<string, string>(namedGroupToRegexMapping);

            try

            {

                foreach (string groupName in namedGroupToRegexMapping.Keys)

                {

                    var match = Regex.Match(title, namedGroupToRegexMapping[groupName]);

                    if (!match.Success)

                    {

                        return false;

                    }



                    namedGroupToMatchedValueMapping[groupName] = match.Value;

                }



                return !namedGroupToRegexMapping.Values.Intersect(namedGroupToMatchedValueMapping.Values).Any();

            }

            catch (Exception)

            {

                return false;

            }

        }



        /// <summary>
        /// The title starts as the location's name. When the rule's SavePath has a sub-path after
        /// the wildcard, the path must end with it and the title comes from AssignTitleToMatch by
        /// object type; with no sub-path, only the folder-versus-library check applies and the name
        /// is kept.
        /// </summary>
        private static bool DoesLocationMatchSavePathProperty(ISPLocation location, WorkflowRule corporateWorkflowRule, out string titleToMatch)

        {

            titleToMatch = location.Name;

            if (!DoesSelectedPathSupportInsertingTags(location.Path, corporateWorkflowRule, out var subPath))

            {

                return false;

            }



            if (!string.IsNullOrEmpty(subPath))

            {

                if (!location.Path.EndsWith(subPath, StringComparison.OrdinalIgnoreCase))

                {

                    return false;

                }



                titleToMatch = AssignTitleToMatch(location.Path, location.ListTitle, location.WebTitle, corporateWorkflowRule, subPath);



                if (string.IsNullOrEmpty(titleToMatch))

                {

                    return false;

                }

            }

            else if (!DoesObjectTypeMatch(location.IsFolder, corporateWorkflowRule))

            {

                return false;

            }



            return true;

        }



        /// <summary>
        /// Maps the object type, ignoring case: folder gives the path segment before the sub-path,
        /// library the list title, site the web title, and anything else empty, which makes the
        /// caller reject the location.
        /// </summary>
        private static string AssignTitleToMatch(string selectedPath, string libraryTitle, string parentSiteTitle, WorkflowRule corporateWorkflowRule, string subPath)

        {

            switch (corporateWorkflowRule.SavePathProperty.ObjectType.ToLowerInvariant())

            {

                case "folder":

                    return PathUtility.GetPathSegmentPrecedingSubPath(selectedPath, subPath);

                case "library":

                    return libraryTitle;

                case "site":

                    return parentSiteTitle;

                default:

                    return string.Empty;

            }

        }



        private static bool DoesSelectedPathSupportInsertingTags(string selectedPath, WorkflowRule corporateRule, out string subPath)

        {

            subPath = string.Empty;

            if (!corporateRule.SavePathProperty.InternalName.Equals("Title", StringComparison.OrdinalIgnoreCase))

            {

                return false;

            }



            var unescapedSavePath = Uri.UnescapeDataString(corporateRule.SavePath).Trim(new[] { '/' });



            string[] pathSeparator = new[] { "*" };

            string[] pathSegments = unescapedSavePath.Split(pathSeparator, StringSplitOptions.RemoveEmptyEntries);



            if (pathSegments.Length == 0 || !selectedPath.StartsWith(pathSegments[0], StringComparison.OrdinalIgnoreCase))

            {

                return false;

            }



            int levels = PathUtility.GetNumberOfExpectedWildcardLevels(pathSegments, out subPath);



            return PathUtility.DoesPathHaveExpectedNumberOfLevels(levels, unescapedSavePath, selectedPath);

        }



        /// <summary>
        /// Used only when no sub-path follows the wildcard: folder needs a folder, library needs a
        /// non-folder, and any other type, including site, fails.
        /// </summary>
        private static bool DoesObjectTypeMatch(bool isFolder, WorkflowRule rule)

        {

            switch (rule.SavePathProperty.ObjectType.ToLowerInvariant())

            {

                case "folder":

                    return isFolder;

                case "library":

                    return !isFolder;

                default:

                    return false;

            }

        }



        /// <summary>
        /// Copies each group's capture from this segment's match. An empty capture means the group
        /// was not in this segment and leaves the stored entry alone, and a capture equal to the
        /// group's regex text is ignored.
        /// </summary>
        private static void MapNamedGroupToMatchedValue(Dictionary<string, string> namedGroupToRegexMapping, IDictionary<string, string> namedGroupToMatchedValueMapping, Match match)

        {

            foreach (var groupName in namedGroupToRegexMapping.Keys)

            {

                var matchedValue = match.Groups[groupName].Value;

                if (!string.IsNullOrEmpty(matchedValue)

                    && namedGroupToRegexMapping[groupName] != matchedValue

                    && namedGroupToMatchedValueMapping.ContainsKey(groupName))

                {

                    namedGroupToMatchedValueMapping[groupName] = matchedValue;

                }

            }

        }



        /// <summary>
        /// Turns each &lt;name&gt; placeholder into (?&lt;name&gt;…) wrapped around the mapping's
        /// text; a segment without placeholders is returned unchanged.
        /// </summary>
        private static string ReplaceNamedGroupInSavePathWithCorrespondingRegex(string savePathSegment, Dictionary<string, string> namedGroupToRegexMapping)

        {

            var regularExpressionFromSavePath = savePathSegment;

            foreach (var groupName in namedGroupToRegexMapping.Keys)

            {

                regularExpressionFromSavePath = regularExpressionFromSavePath.Replace("<" + groupName + ">", "(?<" + groupName + ">" + namedGroupToRegexMapping[groupName] + ")");

            }



            return regularExpressionFromSavePath;

        }



        /// <summary>
        /// Pulls each "(?&lt;name&gt;regex)" out of the keywords, where the group regex holds no
        /// parentheses. GetGroupNames only sets how many passes run; each name is read from the
        /// text, and each found group is replaced by its bare regex so the next pass finds the next
        /// one. Group "0" is the whole match. The 3-second timeout bounds slow patterns; an invalid
        /// pattern gives null, and its rule matches no location.
        /// </summary>
        private static Dictionary<string, string> CreateNamedGroupToRegexMappingForRuleKeywords(string keywords)

        {

            Regex keywordsGroupNameRegex = new Regex(@"\(\?(?<groupName><\w*>)(?<groupRegex>[^()]*)\)", RegexOptions.None, TimeSpan.FromSeconds(3));



            var namedGroupToRegexMapping = new Dictionary<string, string>();



            var workingString = keywords;



            try

            {

                Regex keywordsRegex = new Regex(keywords, RegexOptions.None, TimeSpan.FromSeconds(3));

                foreach (var groupName in keywordsRegex.GetGroupNames().Reverse().Where(r => !r.Equals("0", StringComparison.OrdinalIgnoreCase)))

                {

                    var match = keywordsGroupNameRegex.Match(workingString);

                    if (!match.Success)

                    {

                        // Stops once no named group without inner parentheses remains, which
                        // numbered or nested groups can cause before the pass count runs out.
                        break;

                    }

                    var fullGroupName = match.Groups["groupName"].Value;

                    var fullGroupRegex = match.Groups["groupRegex"].Value;

                    // The key drops the angle brackets: '<client>' becomes 'client'.
                    namedGroupToRegexMapping.Add(fullGroupName.Replace("<", string.Empty).Replace(">", string.Empty), fullGroupRegex);

                    var removeGroupName = "(?" + fullGroupName + fullGroupRegex + ")";

                    // Example: '(?<a>\d+)-(?<b>[A-Z]+)' becomes '\d+-(?<b>[A-Z]+)' after the first
                    // pass, so the second pass finds b.
                    workingString = workingString.Replace(removeGroupName, fullGroupRegex);

                }

            }

            catch

            {

                return null;

            }



            return namedGroupToRegexMapping;

        }



        /// <summary>
        /// Replaces each (?&lt;name&gt;…) in the keywords with its captured value, then removes
        /// every backslash. Example: '\[(?&lt;client&gt;\d+)\]' with client '1234' gives '[1234]'.
        /// </summary>
        private static string CreateEmailFilingTag(string keywords, Dictionary<string, string> namedGroupToMatchedValueMapping)

        {

            var emailFilingTag = keywords;

            foreach (var groupName in namedGroupToMatchedValueMapping.Keys)

            {

                emailFilingTag = Regex.Replace(emailFilingTag, @"\(\?<" + groupName + @">(?<groupRegex>[^\)]*)\)", namedGroupToMatchedValueMapping[groupName]).Replace("\\", string.Empty);

            }



            return emailFilingTag;

        }

    }

}
