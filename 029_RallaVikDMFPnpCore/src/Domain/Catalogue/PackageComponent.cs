/*
 * Catalogue component whose type is taken from the part of its Key after the last underscore. The
 * type is accepted only if it is one of a fixed set of upper-case suffixes; any other key fails
 * with a ProvisioningException.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
  [XmlType(TypeName = "Component")]
  public class PackageComponent : CommonBase
  {
    #region Interface

    public string GetComponentType()
    {
      if (string.IsNullOrWhiteSpace(Key))
      {
        throw new ProvisioningException("In a package there is a component with an empty key.");
      }

      int keyIndex = Key.LastIndexOf('_');

      // Rejects keys with no underscore or with one at position zero (index below 1), and keys
      // ending in an underscore; "SITE_" gives index 4, which equals length minus one, and throws.
      if (keyIndex < 1 || keyIndex == Key.Length - 1)
      {
        throw new ProvisioningException("In a package there is a component with an invalid '" + Key + "' key, keys must follow the established naming convention.");
      }

      string keySuffix = Key.Substring(keyIndex + 1);

      // The match is case-sensitive, so "X_LISTS" returns "LISTS" but "X_lists" throws.
      switch (keySuffix)
      {
        case "ADDCOLUMNS":
        case "CALCULATEDCOLUMNS":
        case "COLUMNDEFAULTVALUES":
        case "DELETELISTS":
        case "DELETEVIEWS":
        case "HIDECOLUMNS":
        case "SITECOLUMNS":
        case "DELETECONTENTTYPES":
        case "FINDLISTS":
        case "LISTITEMS":
        case "REQUIREDCOLUMNS":
        case "SITECOLLECTIONS":
        case "SITECOLLECTIONFEATURES":
        case "LISTADDITIONALSETTINGS":
        case "CONTENTTYPEADDITIONALSETTINGS":
        case "CONTENTTYPES":
        case "LISTCONTENTS":
        case "LISTS":
        case "SITES":
        case "TEAMS":
          case "TERMSETS":
          case "CHANNELS":
          case "SEARCHCONFIGURATIONS":
              return keySuffix;
        default:
          throw new ProvisioningException("In a package there is a component with '" + Key + "' key which has an invalid key suffix of '" + keySuffix + "'.");
      }
    }

    #endregion Interface
  }
}
