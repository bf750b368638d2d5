/*
 * Reads a per-user registry flag that decides whether document sets are created in a folder, and
 * caches the result after the first read.
 */
using Microsoft.Win32;
using System;
using RallaVik.DMF.Interop;

namespace RallaVik.DMF.CommandExtensions.CreateDocumentSet.Utilities
{
   internal static class RegistryUtility
   {
      internal const string CreateNewDocSetRoot = @"Software\RallaVik\DMF\Customizations\RallaVik\CreateNewDocSet";
      const string CreateDocSetInFolder = "CreateDocSetInFolder";

      /// <summary>
      /// Null means not yet read; once set, the value holds for the life of the process, so later
      /// registry changes go unseen.
      /// </summary>
      static bool? s_useCreateDocSetInFolder;
      internal static bool UseCreateDocSetInFolder
      {
         get
         {
            if (s_useCreateDocSetInFolder.HasValue)
               return s_useCreateDocSetInFolder.Value;

            // Only the exact string "1" gives true; a missing key, missing value or read error all
            // yield an empty string, which gives false.
            s_useCreateDocSetInFolder = GetRegistryKeyValue(CreateNewDocSetRoot, CreateDocSetInFolder) == "1";
            return s_useCreateDocSetInFolder.Value;
         }
      }

      /// <summary>
      /// Every failure path returns an empty string, never null. A missing key or value is logged
      /// as information, and an exception is logged as a warning.
      /// </summary>
      static string GetRegistryKeyValue(string key, string name)
      {
         try
         {
            // Opens the key read-only under the current user; OpenSubKey returns null when the key
            // does not exist.
            using (RegistryKey RKey = Registry.CurrentUser.OpenSubKey(key, false))
            {
               if (RKey is null)
               {
                  Logging.LogInformation($"No Reg value found at Key:{key} Name:{name}");
                  return string.Empty;
               }

               object Value = RKey.GetValue(@name);
               if (Value != null)
                  return Convert.ToString(Value);

               Logging.LogInformation($"Value is null at Registry Key:{key} Name:{name}");
               return string.Empty;
            }
         }
         catch (Exception ex)
         {
            Logging.LogWarning(ex.ToString());
            return string.Empty;
         }
      }
   }
}
