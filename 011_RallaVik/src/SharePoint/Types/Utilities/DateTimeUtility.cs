/*
 * Converts DateTime values to and from several ISO 8601 text shapes, always with the invariant
 * culture. TryParseISO8601String tries the sortable, round-trip, SharePoint "Z" and no-ticks
 * offset patterns in that order and keeps the first success, while the Parse methods use
 * ParseExact and throw on a mismatch. Group-by header dates use a separate eight-digit pattern.
 */
using System;
using System.Globalization;

namespace RallaVik.SharePoint.Types.Utilities
{
    public static class DateTimeUtility
    {
        private const string SharePointGroupByHeaderDateTimePattern = "yyyyMMdd";
        /// <summary>
        /// T and Z are not format specifiers here, so both are written literally; the writer
        /// converts to UTC first so that the trailing Z is accurate.
        /// </summary>
        public const string SharePointISO8601DateTimePattern = "yyyy-MM-ddTHH:mm:ssZ";
        /// <summary>
        /// K writes "Z" for UTC values, an offset such as "+02:00" for local ones and nothing for
        /// Unspecified ones, and parsing with RoundtripKind reads the kind back from it.
        /// </summary>
        private const string RoundTripNoTicksISO8601DateTimePattern = "yyyy'-'MM'-'dd'T'HH':'mm':'ssK";

        /// <summary>
        /// Marked UTC; returned as the failure value when a group-by string contains a time part.
        /// </summary>
        public static DateTime MinDateTime { get; } = DateTime.SpecifyKind(new DateTime(1900, 1, 1), DateTimeKind.Utc);

        public static string ToSharePointISO8601String(this DateTime dateTime)
        {
            // ToUniversalTime treats an Unspecified value as local time before converting.
            return dateTime.ToUniversalTime().ToString(SharePointISO8601DateTimePattern, CultureInfo.InvariantCulture);
        }

        public static string ToRoundtripNoTicksISO8601String(this DateTime dateTime)
        {
            return dateTime.ToString(RoundTripNoTicksISO8601DateTimePattern, CultureInfo.InvariantCulture);
        }

        public static string ToRoundtripISO8601String(this DateTime dateTime)
        {
            return dateTime.ToString("o", CultureInfo.InvariantCulture);
        }

        public static string ToSortableISO8601String(this DateTime dateTime)
        {
            // The "s" pattern drops fractions and any kind or offset, so the text does not
            // round-trip the Kind.
            return dateTime.ToString("s", CultureInfo.InvariantCulture);
        }

        public static bool TryParseISO8601String(string s, out DateTime result)
        {
            // Stops at the first pattern that matches. A string with a trailing Z and no fraction
            // fails the first two patterns and is taken by the SharePoint pattern.
            if (TryParseSortableISO8601String(s, out result)
                || TryParseRoundtripISO8601String(s, out result)
                || TryParseSharePointISO8601String(s, out result)
                || TryParseRoundtripNoTicksISO8601String(s, out result))
            {
                return true;
            }

            result = DateTime.MinValue;
            return false;
        }

        public static DateTime ParseISO8601String(string s)
        {
            if (!TryParseISO8601String(s, out DateTime result))
                throw new FormatException("Not a valid ISO 8601 string.");

            return result;
        }

        public static DateTime ParseRoundtripISO8601String(string s)
        {
            return DateTime.ParseExact(s, "o", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        }

        public static DateTime ParseSortableISO8601String(string s)
        {
            return DateTime.ParseExact(s, CultureInfo.InvariantCulture.DateTimeFormat.SortableDateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.None);
        }

        public static DateTime ParseSharePointISO8601String(string s)
        {
            return DateTime.ParseExact(s, SharePointISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        }

        public static DateTime ParseRoundtripNoTicksISO8601String(string s)
        {
            return DateTime.ParseExact(s, RoundTripNoTicksISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        }

        public static bool TryParseGroupByDateTimeString(string s, out DateTime result)
        {
            // Any "T" means a time part is present, so the string is rejected before parsing and
            // the result is the UTC MinDateTime, not DateTime.MinValue; a null string throws here
            // instead of returning false.
            if (s.Contains("T"))
            {
                result = MinDateTime;
                return false;
            }

            if (!DateTime.TryParseExact(s, SharePointGroupByHeaderDateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
            {
                return false;
            }

            // SpecifyKind relabels the parsed midnight as UTC without shifting the clock value.
            result = DateTime.SpecifyKind(result, DateTimeKind.Utc);
            return true;
        }

        public static bool TryParseRoundtripISO8601String(string s, out DateTime result)
        {
            return DateTime.TryParseExact(s, "o", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result);
        }

        public static bool TryParseSortableISO8601String(string s, out DateTime result)
        {
            return DateTime.TryParseExact(s, CultureInfo.InvariantCulture.DateTimeFormat.SortableDateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.None, out result);
        }

        public static bool TryParseSharePointISO8601String(string s, out DateTime result)
        {
            return DateTime.TryParseExact(s, SharePointISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result);
        }

        public static bool TryParseRoundtripNoTicksISO8601String(string s, out DateTime result)
        {
            return DateTime.TryParseExact(s, RoundTripNoTicksISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result);
        }
    }
}
