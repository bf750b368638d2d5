/*
 * Text-level helpers for provisioning XML: they strip the pnp namespace declaration, normalise the
 * casing of boolean and Html attribute values before deserialising, and turn them back to upper
 * case afterwards.
 */
using System;
using System.Text.RegularExpressions;

namespace RallaVik.DMF.PnpCore.Helpers
{
    public static class StringXmlExtensions
    {
        public static string RemovePnpNamespace(this string source)
        {
            return source.Replace(" xmlns:pnp=\"http://schemas.dev.office.com/PnP/2018/05/ProvisioningSchema\"", string.Empty);
        }

        public static string StandardiseXml(this string source, string standardisedText)
        {
            // The pattern is escaped, so it matches the text literally in any casing; a match
            // taking longer than 500 ms throws RegexMatchTimeoutException.
            return Regex.Replace(source, Regex.Escape(standardisedText), standardisedText, RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(500));
        }

        public static string UnstandardiseXml(this string xml)
        {
            return xml
                .Replace("=\"false\"", "=\"FALSE\"")
                .Replace("=\"true\"", "=\"TRUE\"")
                .Replace("Type=\"Html\"", "Type=\"HTML\"");
        }
    }
}
