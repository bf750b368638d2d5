using RallaVik.DMF.WPFExtensions.Models;

namespace RallaVik.DMF.WPFExtensions
{
    /// <summary>
    /// Provides context information about the application state and configuration
    /// for property management operations.
    /// </summary>
    public interface IPropertyDiscoveryContext
    {
        /// <summary>
        /// Gets the metadata prompter used by the properties control for user interactions
        /// during property management operations.
        /// </summary>
        MetadataPrompterBase MetadataPrompter { get; }
        
        /// <summary>
        /// Gets a value indicating whether EDLS functionality is available in the current environment.
        /// </summary>
        bool IsEdlsAvailable { get; }
        
        /// <summary>
        /// Gets or sets a value indicating whether EDLS functionality is enabled by user settings.
        /// </summary>
        bool IsEdlsEnabled { get; set; }
    }
}
