/*
 * Holds a path and web app pair for a save location, with a readable text form.
 */
using System.IO;
using System.Windows;
using System.Windows.Controls;

namespace RallaVik.DMF.OutlookShared
{
    /// <summary>
    /// Json serializable class.
    /// </summary>
    internal partial class RuleSaveLocation
    {
        public string Path { get; set; }
        public string WebApp { get; set; }

        public override string ToString()
        {
            // A null Path or WebApp appears as empty quotes.
            return "RuleSaveLocation: (Path: '" + this.Path + "', WebApp: '" + this.WebApp + "')";
        }
    }
}
