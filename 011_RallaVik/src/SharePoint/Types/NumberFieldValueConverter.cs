/*
 * Converts number field values between stored text and display text. A raw string is normalised
 * from its source culture, parsed as a decimal, and formatted as a number or a percentage,
 * depending on the Percentage attribute of the first Field element in the schema. The decimal
 * places come from an integer display format, the schema's Decimals attribute, or the value
 * itself, in that order. The chosen count is written into the target culture's NumberFormat. In
 * the other direction, display text is parsed in the field's culture and a percentage is divided
 * by 100.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using RallaVik.DMF.Extensibility;

namespace RallaVik.SharePoint.Types
{
    public static class NumberFieldValueConverter
    {
        /// <summary>
        /// Any failure, whether a parse miss or an exception such as one from a read-only culture,
        /// returns the input unchanged. Callers can therefore always display the result.
        /// </summary>
        public static string ConvertToDisplayValue(string value,
                 XDocument doc,
                  CultureInfo valueCultureInfo, 
                CultureInfo convertToCultureInfo,
                 bool renderForDisplayOnly, 
                 string displayFormat) 
        {     
            // Null or whitespace becomes "". That fails the decimal parse and comes back as "".
            value = string.IsNullOrWhiteSpace(value) ? string.Empty : value; 
            string invalidString = value; 
            try
            {
                // The value is a percentage only when the first Field element has a Percentage
                // attribute equal to "true" in any case. A null document or a missing attribute
                // gives false.
                bool isPercentage = doc?.Descendants("Field")
                                        .FirstOrDefault()
                                        ?.Attributes("Percentage")
                                        .FirstOrDefault() != null && doc.Descendants("Field").First().Attributes("Percentage")
                                        .First().Value.ToUpperInvariant() == "TRUE"; 
                // The group separator is removed before the decimal separator is swapped.
                // Otherwise, in a culture such as de-DE, the swapped "." would be stripped again.
                // For example, "1.234,5" becomes "1234,5" and then "1234.5".
                value = value.Replace(" ", string.Empty).Replace(valueCultureInfo.NumberFormat.NumberGroupSeparator, string.Empty); value = value.Replace(valueCultureInfo.NumberFormat.NumberDecimalSeparator, CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator);

                if (!decimal.TryParse(value, NumberStyles.Number,
                                                CultureInfo.InvariantCulture, out decimal number))
                    return invalidString; 
                // The "P" format multiplies by 100, so a stored 0.25 displays as about "25.00 %",
                // depending on the culture.
                string toStringFormat = (isPercentage ? "P" : "N"); 
                // This mutates convertToCultureInfo. A read-only culture throws here, and the
                // catch then returns the original text.
                SetNumberOfDecimalDigits(convertToCultureInfo, displayFormat, isPercentage, doc, number);
                return ConvertToDisplayValue(number, toStringFormat, convertToCultureInfo, renderForDisplayOnly);
            }
            catch
            {
                return invalidString;
            }
        }
        /// <summary>
        /// A displayFormat that parses as an integer sets both the number and the percent digit
        /// counts. Otherwise only the count that matches the field kind is changed.
        /// </summary>
        public static void SetNumberOfDecimalDigits(CultureInfo convertToCultureInfo,
                                                    string displayFormat,
                                                    bool isPercentage,
                                                    XDocument doc,
                                                    decimal number)
        {
            if (int.TryParse(displayFormat, out int userDecimalPlaces))
            {
                convertToCultureInfo.NumberFormat.NumberDecimalDigits = userDecimalPlaces;
                convertToCultureInfo.NumberFormat.PercentDecimalDigits = userDecimalPlaces;
            }
            else
            {
                if (isPercentage)
                {
                    convertToCultureInfo.NumberFormat.PercentDecimalDigits = GetDecimalPlacesForPercentage(doc, number);
                }
                else
                {
                    convertToCultureInfo.NumberFormat.NumberDecimalDigits = GetDecimalPlacesForNumber(doc, number);
                }
            }
        }

        /// <summary>
        /// When the text is not only for display, group separators, spaces, "%" and any other
        /// whitespace are removed. This also covers non-breaking group separators. For example,
        /// 1234.5 as N2 in en-US gives "1,234.50" and then "1234.50". A percentage stays scaled by
        /// 100, so 0.25 gives "25.00".
        /// </summary>
        private static string ConvertToDisplayValue(decimal number,
                                             string toStringFormat,
                                             CultureInfo fieldCultureInfo,
                                             bool renderForDisplayOnly)
        {
            try
            {
                string displayValue = number.ToString(toStringFormat, fieldCultureInfo);
                if (!renderForDisplayOnly)
                {
                    displayValue = displayValue.Replace(" ", "").Replace("%", "").Replace(fieldCultureInfo.NumberFormat.NumberGroupSeparator, "");
                    List<char> ch = displayValue.ToList();
                    // This catches whitespace characters that the literal space replacement above
                    // misses.
                    ch.RemoveAll(char.IsWhiteSpace);
                    displayValue = new string(ch.ToArray());
                }
                return displayValue;
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Null or empty display text is returned as is. Otherwise the text is parsed in the
        /// field's culture, scaled down for percentages, and written with invariant formatting. For
        /// example, "25,5" in de-DE for a percentage field gives 25.5, then 0.255, then "0.255".
        /// </summary>
        public static string ConvertToRawStringValue(FieldValue fv)
        {
            if (string.IsNullOrEmpty(fv.DisplayValue)) return fv.DisplayValue;

            CultureInfo cultureInfo = GetCultureInfo(fv);

            return ConvertToRawValue(fv.DisplayValue, 
                                    fv.Field.Number1.IsPercentage,
                                    cultureInfo).ToString(CultureInfo.InvariantCulture).Replace(" ", "");
        }
        /// <summary>
        /// A failed parse leaves number at 0 and skips the scaling, so unreadable text yields 0
        /// rather than an error.
        /// </summary>
        public static decimal ConvertToRawValue(string displayValue, 
                                                bool isPercentageField, 
                                                CultureInfo cultureInfo)
        {
            if (decimal.TryParse(displayValue, NumberStyles.Number, cultureInfo.NumberFormat, out decimal number)
                && isPercentageField)
            {
                number *= .01m;               
            }
            return number;
        }
        /// <summary>
        /// The field's LCID is the base culture, and an integer "LCID" entry in the field's
        /// Properties overrides it. Passing false means the culture's default settings are used,
        /// not the current user's overrides.
        /// </summary>
        private static CultureInfo GetCultureInfo(FieldValue fv)
        {
            var cultureInfo = new CultureInfo(fv.Field.LCID, false);
            return fv.Field.Properties.ContainsKey("LCID") && int.TryParse(fv.Field.Properties["LCID"], out int lcid)
                               ? new CultureInfo(lcid, false) : cultureInfo;
        }

        public static int GetDecimalPlacesForNumber(XDocument fieldXml, decimal number)
        {
          return GetDecimalPlaces(fieldXml, number);
        }

        /// <summary>
        /// Digits are derived from the value times 100 because percentages are displayed scaled.
        /// For example, 0.125 becomes 12.5, which gives 1 digit and "12.5 %".
        /// </summary>
        public static int GetDecimalPlacesForPercentage(XDocument fieldXml, decimal number)
        {
            int decimals = GetNumberOfDecimalPlacesFromField(fieldXml);
            return (decimals >= 0) ? decimals : DetermineDecimalPlaces((double)(number * 100));
        }

        /// <summary>
        /// Returns -1 when the document, the first Field element, or its Decimals attribute is
        /// missing or empty. A non-numeric Decimals value makes Convert.ToInt32 throw.
        /// </summary>
        public static int GetNumberOfDecimalPlacesFromField(XDocument xDoc)
        {
            return xDoc?.Descendants("Field").FirstOrDefault()?.Attributes("Decimals").FirstOrDefault() == null ||
                    string.IsNullOrEmpty(xDoc.Descendants("Field").First().Attributes("Decimals").FirstOrDefault()?.Value)
                    ? -1 : Convert.ToInt32(xDoc.Descendants("Field").First().Attributes("Decimals").FirstOrDefault()?.Value);
        }
        /// <summary>
        /// A Decimals attribute of 0 or more wins. Only -1 falls back to counting the value's own
        /// digits.
        /// </summary>
        private static int GetDecimalPlaces(XDocument fieldXml, decimal number)
        {
            int decimals = GetNumberOfDecimalPlacesFromField(fieldXml);
            return (decimals >= 0) ? decimals : DetermineDecimalPlaces((double)number);
        }
        /// <summary>
        /// Counts fractional digits of the invariant fixed-point text after trailing zeros are
        /// dropped. 12.50 becomes "12.5", which gives 1, and 0.00001 gives 5. Whole numbers give 0.
        /// </summary>
        private static int DetermineDecimalPlaces(double numberValue)
        {
            // The tolerance is tiny, so in practice this only catches values with no fractional
            // part.
            if (Math.Abs(numberValue % 1) <= (Double.Epsilon * 100))
                return 0;
            // The custom format avoids exponent notation and drops trailing zeros. It keeps up to
            // 28 fractional digits.
            var nums = numberValue.ToString("0.############################", CultureInfo.InvariantCulture).Split(new char[] { '.' });
            if (nums.Length <= 1)
                return 0;
            var numberAfterDp = nums[1];
            if (string.IsNullOrWhiteSpace(numberAfterDp))
                return 0;
            while (numberAfterDp.EndsWith("0"))
                numberAfterDp = numberAfterDp.TrimEnd('0');
            if (numberAfterDp == string.Empty)
                return 0;
            return numberAfterDp.Length;
        }
    }
}
