using System;
using RallaVik.DMF.Outlook.Rules.Utility;
using Xunit;

namespace DMF.Tests.OutlookRules
{
    public class PathUtilityTests
    {
        [Fact]
        public void Authority_AndSegments_KeepEscapedSlashesInsideASegment()
        {
            Assert.Equal("https://sp.example:8443", PathUtility.GetPathAuthority("https://sp.example:8443/sites/a?x=1"));
            Assert.Equal("", PathUtility.GetPathAuthority("  "));
            Assert.Equal(new[] { "sites", @"A\/B", "Docs" }, PathUtility.GetSavePathSegments(@"/sites/A\/B/Docs", new[] { "/" }, StringSplitOptions.RemoveEmptyEntries));
        }

        [Fact]
        public void WildcardLevels_SubPath_AndLevelCount()
        {
            Assert.Equal((2, "/Docs"), (PathUtility.GetNumberOfExpectedWildcardLevels(new[] { "sites/", "2/Docs" }, out var sub), sub));
            Assert.Equal((3, ""), (PathUtility.GetNumberOfExpectedWildcardLevels(new[] { "sites/", "3" }, out sub), sub));
            Assert.Equal((0, ""), (PathUtility.GetNumberOfExpectedWildcardLevels(new[] { "sites/" }, out sub), sub));

            Assert.True(PathUtility.DoesPathHaveExpectedNumberOfLevels(2, "sites/*2/Docs", "sites/a/b/Docs"));
            Assert.False(PathUtility.DoesPathHaveExpectedNumberOfLevels(2, "sites/*2/Docs", "sites/a/Docs"));
            Assert.True(PathUtility.DoesPathHaveExpectedNumberOfLevels(0, "x", "a/b/c"));

            Assert.Equal("B", PathUtility.GetPathSegmentPrecedingSubPath("sites/A/B/Docs", "/Docs"));
            Assert.Equal("Docs", PathUtility.GetPathSegmentPrecedingSubPath("sites/A/B/Docs", null));
            Assert.Equal("", PathUtility.GetPathSegmentPrecedingSubPath("sites/A/B", "/Docs"));
        }
    }
}
