/*
 * Licence entry in a package, identified by a Code attribute that reads back upper-cased.
 */
using RallaVik.DMF.PnpCore.Domain.Common;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.Catalogue
{
  [XmlType(TypeName = "Licence")]
  public class PackageLicence : CommonMerge
  {
    [XmlAttribute(AttributeName = "Code")]
    public string Code { get { return GetCode(); } set { _code = value; } }

    private string _code;

    /// <summary>
    /// Get uppercase
    /// </summary>
    private string GetCode()
    {
      if (!string.IsNullOrWhiteSpace(_code))
      {
        return _code.ToUpper();
      }

      // Blank or whitespace-only codes read as null rather than as an empty string.
      return null;
    }
  }
}
