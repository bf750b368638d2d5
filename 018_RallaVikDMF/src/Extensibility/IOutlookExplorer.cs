using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
    /// <summary>
    /// Exposes methods for interaction with the Outlook explorer.
    /// </summary>
    [ComVisible(true), Guid("6D7792F1-24D1-4555-949E-15E932E6B6B0")]
    public interface IOutlookExplorer
    {
        /// <summary>
        /// Gets the file locations to save when initiating a save ribbon button.
        /// </summary>
        ISaveAttachment GetFileLocationsToSave(string paramsXml, object olNamespace);
    }
}
