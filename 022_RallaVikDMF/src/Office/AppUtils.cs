using rallavik.office.utilities;

namespace RallaVik.DMF.Office
{
    /// <summary>
    /// Class containing utility functions relating to the host Office application.
    /// </summary>
    public static class AppUtils
    {        
        /// <summary>
        /// Supports the property promotion.
        /// </summary>
        /// <param name="fileextension">The fileextension.</param>
        /// <returns></returns>
        public static bool SupportsPropertyPromotion(string fileextension)
        {
            // Pass-through so callers in this assembly can ask about promotion support without
            // referencing the utilities library directly.
            return OfficeFile.SupportsPropertyPromotion(fileextension);
        }
    }
}
