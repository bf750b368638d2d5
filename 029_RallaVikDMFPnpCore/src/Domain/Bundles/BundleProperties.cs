/*
 * Stores bundle properties in a dictionary keyed by the upper-cased property name, so key
 * constants written in upper case can be used directly for lookup.
 */
using RallaVik.DMF.PnpCore.Domain.Catalogue;
using System;
using System.Collections.Generic;

namespace RallaVik.DMF.PnpCore.Domain.Bundles
{
  public class BundleProperties : Dictionary<string, BundleProperty>
  {
    public void Add_Property(BundleProperty bundleProperty)
    {
      // Dictionary.Add throws on a duplicate key, so "Title" and "TITLE" in one set collide; a
      // null Name throws inside Name_HashCode.
      Add(bundleProperty.Name_HashCode, bundleProperty);
    }
  }

  public class BundleProperty
  {
    #region Properties
    /// <summary>
    /// Uses culture-sensitive ToUpper and is recomputed on each read.
    /// </summary>
    public string Name_HashCode { get { return Name.ToUpper(); } }
    public string Name { get; private set; }
    public string Value { get; private set; }
    #endregion Properties
    #region Constructor
    public BundleProperty(string name, string value)
    {
      this.Name = name;
      this.Value = value;
    }
    #endregion Constructor

  }
}
