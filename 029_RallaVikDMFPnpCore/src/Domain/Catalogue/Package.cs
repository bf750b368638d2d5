/*
 * Catalogue package read from XML, holding options and licences, which can overlay a custom
 * package onto itself. Setting DataType pushes the new value down to every option, and each option
 * passes it on to its components. MergeCustomData replaces the licence list when the custom
 * package has any licences, then merges options by key, recursing into matching options and adding
 * unmatched ones as custom.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using System.Collections.Generic;
using System;
using RallaVik.Solutions.Provisioning.Shared.Domain.Data;
using System.Xml.Serialization;
using System.Linq;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
  [XmlType(TypeName = "Package")]
  [Serializable]
  public class Package : CommonBase
  {
    #region Properties

    [XmlAttribute(AttributeName = "HasMenus")]
    public bool HasMenus { get; set; } = true;

    [XmlElement(ElementName = "Description")]
    public string Description { get { return GetDescription(); } set { _description = value; } }

    [XmlElement(ElementName = "Option")]
    public List<PackageOption> Options { get; set; } = new List<PackageOption>();

    [XmlArray(ElementName = "Licences")]
    [XmlArrayItem(ElementName = "Licence")]
    public List<PackageLicence> Licences { get; set; } = new List<PackageLicence>();

    #endregion Properties

    #region Fields

    private string _description;

    #endregion Fields

    #region Methods

    public bool ContainsLicences()
    {
      return Licences.Count > 0;
    }

    public IEnumerable<PackageOption> GetPackageOption(string optionKey)
    {
      // The key match ignores case, so "Basic" and "BASIC" both match; the result is lazy and may
      // hold zero or several options.
      return Options.Where(option => option.Key.Equals(optionKey, StringComparison.OrdinalIgnoreCase));
    }

    #endregion Methods

    #region Interface

    [XmlIgnore]
    public override DataType DataType
    {
      get { return _dataType; }
      set
      {
        // Cascades only on a real change, so reassigning the same value leaves untouched any
        // DataType the options set themselves.
        if (value != _dataType)
        {
          foreach (PackageOption currentOption in Options)
          {
            currentOption.DataType = value;
          }
        }
        _dataType = value;
      }
    }

    #endregion Interface

    #region Fields

    private DataType _dataType = DataType.Default;

    #endregion Fields

    #region Interface

    internal bool ContainsLicence(HashSet<string> existingLicenceHashByCode)
    {
      return Licences.Any(l => existingLicenceHashByCode.Contains(l.Code));
    }

    /// <summary>
    /// Iterate through the custom package and merge items into this package
    /// </summary>
    internal void MergeCustomData(Package customPackage)
    {
      if (customPackage.Licences.Count > 0)
      {
        // Custom licences replace the existing ones rather than extend them. Each is flagged
        // Override, and the package becomes Mixture, which the setter also pushes onto the options
        // present before the option merge.
        Licences = new List<PackageLicence>();

        foreach (var customLicence in customPackage.Licences)
        {
          customLicence.DataType = DataType.Override;
          Licences.Add(customLicence);
        }

        DataType = DataType.Mixture;
      }

      Dictionary<string, PackageOption> harmonisedPackageOptions = Options.ToDictionary(option => option.Key, option => option);

      foreach (var customOption in customPackage.Options)
      {
        // A later custom option whose key matches an earlier, newly added custom option also lands
        // here and is merged into it rather than added twice.
        if (harmonisedPackageOptions.ContainsKey(customOption.Key))
        {
          harmonisedPackageOptions[customOption.Key].MergeCustomData(customOption);
          continue;
        }

        // Marking the option Custom also cascades Custom to its components through the
        // PackageOption setter.
        customOption.DataType = DataType.Custom;
        harmonisedPackageOptions.Add(customOption.Key, customOption);
      }

      Options = harmonisedPackageOptions.Values.ToList();
    }

    #endregion Interface

    #region Private methods

    private string GetDescription()
    {
      if (!string.IsNullOrWhiteSpace(_description))
      {
        return _description.Trim();
      }

      return string.Empty;
    }

    #endregion Private methods

  }
}
