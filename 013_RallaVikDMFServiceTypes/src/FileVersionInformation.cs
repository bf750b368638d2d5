/*
 * Serializable details of one file version, with its creation time kept in UTC.
 */
using System;

namespace RallaVik.DMF.ServiceTypes
{
    [Serializable]
    public class FileVersionInformation
    {
        public string CheckInComment { get; set; }

        public DateTime CreatedUtc { get; set; }

        /// <summary>
        /// Converts to local time and joins the culture's short date and short time with a space.
        /// For example, 14:30 UTC on a UTC+2 machine shows as 16:30 in that culture's format.
        /// </summary>
        public string CreatedLocal { get { return CreatedUtc.ToLocalTime().ToShortDateString() + " " + CreatedUtc.ToLocalTime().ToShortTimeString(); } }

        public string CreatedBy { get; set; }

        public bool IsCurrentVersion { get; set; }

        public string Url { get; set; }

        public string VersionLabel { get; set; }
    }
}
