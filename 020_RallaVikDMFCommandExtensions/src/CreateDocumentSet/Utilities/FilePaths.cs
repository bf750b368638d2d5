/*
 * Builds fixed paths to three XML configuration files inside a CreateNewDocSet subfolder of the
 * shared extensions directory.
 */
using System.IO;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities
{
   internal static class FilePaths
   {
      /// <summary>
      /// Static initializers run in textual order, so this must stay above the fields that use it;
      /// otherwise they would read null and lose the folder part. The trailing separator lets file
      /// names be appended directly.
      /// </summary>
      static readonly string s_storeExtensionLocation = $"{Internal.CommonFilePaths.RallaVikExtensionsPath}{Path.DirectorySeparatorChar}CreateNewDocSet{Path.DirectorySeparatorChar}";
      public static readonly string StoreDocSetConfigFile = $"{s_storeExtensionLocation}DocSetConfiguration.xml";
      public static readonly string StoreDefaultConfigFile = $"{s_storeExtensionLocation}DefaultConfiguration.xml";
      public static readonly string StoreDocSetWithFoldersConfigFile = $"{s_storeExtensionLocation}DocSetWithFoldersConfiguration.xml";
   }
}
