// Stand-in for Microsoft.SharePoint.Client.Utilities (SharePoint CSOM, not served here). The webs of the in-memory farm
// keep UTC as their time zone and format in the culture of their language.
using System;
using System.Globalization;

namespace Microsoft.SharePoint.Client.Utilities
{
    public enum DateTimeFormat
    {
        DateTime = 0,
        DateOnly = 1,
        TimeOnly = 2,
        ISO8601 = 3,
        MonthDayOnly = 4,
        MonthYearOnly = 5,
        LongDate = 6,
        UnknownFormat = 7
    }

    [Flags]
    public enum PrincipalType
    {
        None = 0,
        User = 1,
        DistributionList = 2,
        SecurityGroup = 4,
        SharePointGroup = 8,
        All = 15
    }

    [Flags]
    public enum PrincipalSource
    {
        None = 0,
        UserInfoList = 1,
        Windows = 2,
        MembershipProvider = 4,
        RoleProvider = 8,
        All = 15
    }

    public static class Utility
    {
        /// <summary>Formats the UTC time in the web's time zone (UTC) and culture.</summary>
        public static ClientResult<string> FormatDateTime(ClientRuntimeContext context, Web web, DateTime datetime, DateTimeFormat format)
        {
            CultureInfo culture = CultureInfo.GetCultureInfo((int)web.Language == 0 ? 1033 : (int)web.Language);
            string pattern = format == DateTimeFormat.ISO8601 ? "s" : format == DateTimeFormat.DateOnly ? "d" : format == DateTimeFormat.TimeOnly ? "t"
                : format == DateTimeFormat.MonthDayOnly ? "M" : format == DateTimeFormat.MonthYearOnly ? "Y" : format == DateTimeFormat.LongDate ? "D" : "g";
            return new ClientResult<string>(datetime.ToUniversalTime().ToString(pattern, culture));
        }
    }
}
