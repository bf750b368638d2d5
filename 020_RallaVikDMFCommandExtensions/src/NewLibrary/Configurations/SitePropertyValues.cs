/*
 * A dictionary of string keys to string values, under its own type name.
 */
using System.Collections.Generic;

namespace RallaVik.DMF.CommandExtensions.NewLibrary.Configurations
{
  public class  SitePropertyValues : Dictionary<string, string>
  {
   
  }

}
