using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Extensibility.Profiling;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// An Office file about to be saved to a location, as the metadata providers see it: they may change the
    /// location or cancel the save.
    /// </summary>
    internal class OfficeFileSave : IOfficeFileSave
    {
        internal OfficeFileSave(IDMFOfficeFile officeFile, ISPLocation location)
        {
            OfficeFile = officeFile;
            Location = location;
        }

        public bool Cancel { get; set; }

        public IDMFOfficeFile OfficeFile { get; }

        public ISPLocation Location { get; set; }
    }
}
