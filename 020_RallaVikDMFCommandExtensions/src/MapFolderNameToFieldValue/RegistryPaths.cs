/*
 * Names the registry locations that ProviderSettings reads under HKEY_CURRENT_USER. Root holds the
 * Disable and EnableMultiple values. TargetContentTypes is a subkey whose children each carry the
 * remaining value names for one content type mapping.
 */
namespace RallaVik.DMF.CommandExtensions.MapFolderNameToFieldValue
{
    internal static class RegistryPaths
    {
        public const string Root = @"Software\RallaVik\DMF\Customizations\RallaVik\MapFolderNameToFieldValue";

        /// <summary>
        /// Each value name equals its field name through nameof, so renaming a field changes which
        /// registry value is read.
        /// </summary>
        public static readonly string Disable = nameof(Disable);
        public static readonly string EnableMultiple = nameof(EnableMultiple);
        
        /// <summary>
        /// This is a full key path rather than a value name: Root followed by \TargetContentTypes.
        /// </summary>
        public static readonly string TargetContentTypes = Root + @"\" + nameof(TargetContentTypes);

        public static readonly string ContentTypeName = nameof(ContentTypeName);
        public static readonly string MapToFieldInternalName = nameof(MapToFieldInternalName);

        public static readonly string AllowedContainerTypes = nameof(AllowedContainerTypes);
        public static readonly string AllowedRootContainerTypes = nameof(AllowedRootContainerTypes);
        public static readonly string AllowedHosts = nameof(AllowedHosts);
        public static readonly string AllowedLists = nameof(AllowedLists);
        public static readonly string AllowedSites = nameof(AllowedSites);
        public static readonly string IgnoreCase = nameof(IgnoreCase);
        public static readonly string IgnoredContainerTypes = nameof(IgnoredContainerTypes);
        public static readonly string IgnoredRootContainerTypes = nameof(IgnoredRootContainerTypes);
        public static readonly string IgnoredHosts = nameof(IgnoredHosts);
        public static readonly string IgnoredLists = nameof(IgnoredLists);
        public static readonly string IgnoredSites = nameof(IgnoredSites);
    }
}
