/*
 * Reads per-user values under HKEY_CURRENT_USER as strings and turns them into nullable flags,
 * with null standing for a value that is absent, unreadable or not numeric.
 */
using Microsoft.Win32;
using System;

namespace RallaVik.DMF.PnpCore.Helpers
{
  public static class RegistryHelper
  {
    /// <summary>
    /// Only the integer 1 maps to true. "1" gives true, "0" or "2" give false, and blank or
    /// non-numeric text such as "yes" gives null.
    /// </summary>
    public static Boolean? Get_HKEY_CURRENT_USER_RegistryKey_Name_BooleanValue(string registryKeyPath, string name)
    {
      var stringValue = Get_HKEY_CURRENT_USER_RegistryKey_Name_StringValue(registryKeyPath, name);
      if (String.IsNullOrWhiteSpace(stringValue)) return null;

      const int True = 1;

      Int32 integerValue;
      if (Int32.TryParse(stringValue, out integerValue))
      {
        return (integerValue == True);
      }

      return null;
    }

    /// <summary>
    /// Opens the key read-only and converts whatever value type is stored with Convert.ToString. A
    /// missing key, a missing value or any exception all yield null.
    /// </summary>
    private static string Get_HKEY_CURRENT_USER_RegistryKey_Name_StringValue(string registryKeyPath, string name)
    {
      try
      {
        using (RegistryKey currentKey = Registry.CurrentUser.OpenSubKey(registryKeyPath, writable: false))
        {
          if (currentKey != null)
          {
            var registryValue = currentKey.GetValue(name);
            if (registryValue != null)
            {
              return Convert.ToString(registryValue);
            }
          }
        }
      }
      catch (Exception)
      {
      }

      return null;
    }
  }
}
