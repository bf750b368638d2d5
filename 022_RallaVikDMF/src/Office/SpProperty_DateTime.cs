using System;
using System.Globalization;
using RallaVik.DMF.ServiceTypes;
using RallaVik.DMF.WPFExtensions.Utilities;
using RallaVik.SharePoint.Types;
using RallaVik.SharePoint.Types.Utilities;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Writes a date column as SharePoint's UTC ISO 8601 ("yyyy-MM-ddTHH:mm:ssZ"). The column holds ISO 8601; a
    /// date typed in the web's culture is read in that culture.
    /// </summary>
    class SpProperty_DateTime : SpProperty
    {
        private readonly string _siteUrl;
        private readonly Server _server;

        internal SpProperty_DateTime(FieldValue fieldValue, bool isXmlFileFormat, string siteUrl, Server server)
            : base(fieldValue, isXmlFileFormat)
        {
            _siteUrl = siteUrl;
            _server = server;
        }

        protected override string Text
        {
            get
            {
                var value = fieldValue.Value;
                if (string.IsNullOrEmpty(value))
                    return string.Empty;
                if (DateTimeUtility.TryParseISO8601String(value, out var date)
                    || DateTime.TryParse(value, CultureInfoUtils.GetCultureInfo(_siteUrl, _server, true), DateTimeStyles.None, out date))
                    return date.ToSharePointISO8601String();
                return string.Empty;
            }
        }
    }
}
