/*
 * Turns an audit event's XML fragment into a version string for display. The fragment is wrapped
 * in one EventData root so it parses even with several top-level elements, and Version/Major and
 * Version/Minor are read. A non-string value, a missing or non-integer Major, or any parse error
 * gives "N/A". A missing Minor counts as 0, so Major 3 alone shows "3.0".
 */
using System;
using System.Globalization;
using System.Xml.Linq;
using RallaVik.DMF.Utilities;

namespace RallaVik.DMF.WPFExtensions
{
    public class AuditEventDataValueConverter : OneWayConverter
    {
        private const string NoData = "N/A";

        public override object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {

            try
            {
                string eventValue = value as string;
                if (eventValue == null)
                    return NoData;

                XDocument eventDataDocument = XDocument.Parse("<EventData>" + eventValue + "</EventData>");

                var versionData = eventDataDocument.Root?.Element("Version");
                if (versionData == null)
                    return NoData;

                int majorVersion;
                if (!int.TryParse(versionData.Element("Major")?.Value,
                    NumberStyles.Integer, CultureInfo.InvariantCulture, out majorVersion))
                    return NoData;

                int minorVersion;
                if (!int.TryParse(versionData.Element("Minor")?.Value,
                                  NumberStyles.Integer, CultureInfo.InvariantCulture, out minorVersion))
                    minorVersion = 0;

                return string.Format("{0}.{1}", majorVersion, minorVersion);

            }
            catch 
            {
                return NoData;
            }
        }
    }
}
