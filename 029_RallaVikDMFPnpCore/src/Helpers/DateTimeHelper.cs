/*
 * Formats DateTime values as ISO 8601 text in several patterns and parses such text back, always
 * with the invariant culture so results do not depend on the machine's locale.
 * TryParseISO8601String tries four parse patterns in a fixed order and keeps the first that
 * matches. ParseISO8601String wraps it and throws FormatException instead. A separate parser reads
 * compact group-by header dates as UTC, and MinDateTime supplies a UTC 1 January 1900 value that
 * this parser returns on one rejection path.
 */
using System;
using System.Globalization;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class DateTimeHelper
    {
        /// <summary>
        /// Year, month and day as eight digits with no separators or time part; only
        /// TryParseGroupByDateTimeString reads it.
        /// </summary>
        private const string SharePointGroupByHeaderDateTimePattern = "yyyyMMdd";

        /// <summary>
        /// T and Z are not format specifiers here, so both are copied literally: the formatter
        /// writes Z whatever the value's Kind is.
        /// </summary>
        public const string SharePointISO8601DateTimePattern = "yyyy-MM-ddTHH:mm:ssZ";

        /// <summary>
        /// Quoted separators are literal and there are no fractional seconds; K writes Z for a Utc
        /// value, a +hh:mm offset for Local, and nothing for Unspecified.
        /// </summary>
        private const string RoundTripNoTicksISO8601DateTimePattern = "yyyy'-'MM'-'dd'T'HH':'mm':'ssK";

        public static string ToSharePointISO8601String(this DateTime dateTime)
        {
            // Converting to UTC first makes the literal Z true; an Unspecified value is treated as
            // local time by ToUniversalTime.
            return dateTime.ToUniversalTime().ToString(DateTimeHelper.SharePointISO8601DateTimePattern, CultureInfo.InvariantCulture);
        }

        public static string ToRoundtripNoTicksISO8601String(this DateTime dateTime)
        {
            // There is no UTC conversion, so the K specifier reflects the value's own Kind and
            // local times keep their offset.
            return dateTime.ToString(DateTimeHelper.RoundTripNoTicksISO8601DateTimePattern, CultureInfo.InvariantCulture);
        }

        public static string ToRoundtripISO8601String(this DateTime dateTime)
        {
            // The o format keeps seven fractional-second digits and the Kind marker, so
            // ParseRoundtripISO8601String can restore the value.
            return dateTime.ToString("o", CultureInfo.InvariantCulture);
        }

        public static string ToSortableISO8601String(this DateTime dateTime)
        {
            // The s format has no offset or Kind marker, so Kind is lost when the text is parsed
            // back.
            return dateTime.ToString("s", CultureInfo.InvariantCulture);
        }

        public static bool TryParseISO8601String(string s, out DateTime result)
        {
            // The order decides which pattern, and so which Kind handling, wins when more than one
            // could match; each failed attempt overwrites result.
            if (!DateTimeHelper.TryParseSortableISO8601String(s, out result))
            {
                // result should be throw away
                if (!DateTimeHelper.TryParseRoundtripISO8601String(s, out result))
                {
                    // result should be throw away
                    if (!DateTimeHelper.TryParseSharePointISO8601String(s, out result))
                    {
                        // result should be throw away
                        if (!DateTimeHelper.TryParseRoundtripNoTicksISO8601String(s, out result))
                        {
                            // The result is DateTime.MinValue here, whereas
                            // TryParseGroupByDateTimeString returns MinDateTime when it rejects a
                            // string containing T.
                            result = DateTime.MinValue;
                            return false;
                        }
                    }
                }
            }

            return true;
        }

        public static DateTime ParseISO8601String(string s)
        {
            DateTime result;
            if (!DateTimeHelper.TryParseISO8601String(s, out result))
            {
                throw new FormatException("Not a valid ISO 8601 string.");
            }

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
            return DateTime.ParseExact(s, DateTimeHelper.SharePointISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        }

        public static DateTime ParseRoundtripNoTicksISO8601String(string s)
        {
            return DateTime.ParseExact(s, DateTimeHelper.RoundTripNoTicksISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
        }

        public static bool TryParseGroupByDateTimeString(string s, out DateTime result)
        {
            // A string containing T is a full date-time rather than a header date, so it is
            // rejected before any parsing.
            if (s.Contains("T"))
            {
                result = DateTimeHelper.MinDateTime;
                return false;
            }

            if (!DateTime.TryParseExact(s, DateTimeHelper.SharePointGroupByHeaderDateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.None, out result))
            {
                // On failure, result keeps the value that TryParseExact wrote, DateTime.MinValue.
                return false;
            }

            // A parse with DateTimeStyles.None gives Kind Unspecified; SpecifyKind marks it Utc
            // without shifting the clock value.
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
            return DateTime.TryParseExact(s, DateTimeHelper.SharePointISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result);
        }

        public static bool TryParseRoundtripNoTicksISO8601String(string s, out DateTime result)
        {
            return DateTime.TryParseExact(s, DateTimeHelper.RoundTripNoTicksISO8601DateTimePattern, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out result);
        }

        /// <summary>
        /// Created once and returned by every read, with Kind set to Utc.
        /// </summary>
        public static DateTime MinDateTime { get; } = DateTime.SpecifyKind(new DateTime(1900, 1, 1), DateTimeKind.Utc);
    }
}
