/*
 * Turns web-service XML into artifact objects for a tree: ProcessWebChildren builds the lists and
 * sub-webs under a given parent web, and GetSites builds site collections, each with a root web
 * filled from the site's own values. NodesToHide supplies display names that hide lists; only
 * ProcessWebChildren uses it, and it rereads the setting on every access.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using RallaVik.DMF.SharePointArtifacts;
using System.Xml.Linq;
using System.Web;

namespace RallaVik.DMF.LocalService.Utilities
{
  public static class WebServiceProcessing
  {
    /// <summary>
    /// Reloads the setting on each get, so edits apply without a restart. The value is split on
    /// CRLF with empty lines dropped; for example, "Style Library\r\n\r\nSite Assets" gives two
    /// names.
    /// </summary>
    internal static List<string> NodesToHide
    {
      get
      {
        DMFUtilities.DMFSettings.Current.TreeNodesToHide.Reload();
        var nodes = DMFUtilities.DMFSettings.Current.TreeNodesToHide.Value.Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries).ToList();
        return nodes;
      }
    }

    public static List<miveRenArtifact> ProcessWebChildren(miveRenWeb parentWeb, XmlNode data)
    {
      var ret = new List<miveRenArtifact>();

      string xpath = "";
      // A path that starts with "//" searches from the root of the owning document, so it finds
      // doclib elements anywhere in that document, not only under data.
      xpath = "//doclib";
      foreach (XmlNode listNode in data.SelectNodes(xpath))
      {
        var childList = new miveRenList(listNode, parentWeb);

        // Hidden names are matched ignoring case. The property is read once per list node, so the
        // setting reloads that often.
        if (NodesToHide.Contains(childList.DisplayText, StringComparer.CurrentCultureIgnoreCase))
          continue;
        // When list IDs repeat, only the first list with that ID is kept.
        if (ret.Count(x => x.ID == childList.ID) == 0)
        {
          ret.Add(childList);
        }
      }

      xpath = "//web";
      // Webs are neither deduplicated nor filtered by NodesToHide.
      foreach (XmlNode webNode in data.SelectNodes(xpath))
      {
        var childWeb = new miveRenWeb();
        // The nicesitename, webid, siteaddress and children attributes are required: if one is
        // missing, reading it throws NullReferenceException. A webid that is not a GUID throws
        // FormatException.
        childWeb.DisplayText = webNode.Attributes["nicesitename"].Value;
        childWeb.ID = new Guid(webNode.Attributes["webid"].Value);
        childWeb.SiteID = parentWeb.SiteID;

        childWeb.FullPathString = webNode.Attributes["siteaddress"].Value;

        childWeb.Description = webNode.Attributes["description"] != null ? webNode.Attributes["description"].Value : string.Empty;

        if (webNode.Attributes["chtoken"] != null && !string.IsNullOrEmpty(webNode.Attributes["chtoken"].Value))
        {
          childWeb.ChangeToken = webNode.Attributes["chtoken"].Value;
        }
        if (webNode.Attributes["sitecollectionchtoken"] != null && !string.IsNullOrEmpty(webNode.Attributes["sitecollectionchtoken"].Value))
        {
          childWeb.SiteChangeToken = webNode.Attributes["sitecollectionchtoken"].Value;
        }
        if (webNode.Attributes["effectivepermissions"] != null && !string.IsNullOrEmpty(webNode.Attributes["effectivepermissions"].Value))
        {
          childWeb.EffectiveBasePermissions = (SPBasePermissions)Convert.ToUInt64(webNode.Attributes["effectivepermissions"].Value);
        }
        else
        {
          // With no permissions given, all bits except the sign bit are set.
          childWeb.EffectiveBasePermissions = (SPBasePermissions)long.MaxValue;
        }
        long children = 0;
        // If children does not parse, Children keeps whatever value the constructor gave it.
        if (long.TryParse(webNode.Attributes["children"].Value, out children))
        {
          childWeb.Children = children;
        }
        ret.Add(childWeb);
      }
      return ret;
    }

    public static List<miveRenSite> GetSites(XmlNode data)
    {
      var ret = new List<miveRenSite>();
      try
      {
        // The node is reparsed through its OuterXml so LINQ to XML can query it.
        var x = System.Xml.Linq.XDocument.Parse(data.OuterXml);
        IEnumerable<System.Xml.Linq.XElement> all_sites = from p in x.Descendants("sitecollection") select p;
        if (all_sites.Count() > 0)
        {
          foreach (var sitecol in all_sites)
          {
            var s = new miveRenSite();
            // Only the sitetype values "usermysite" and "colleague" mark a personal site.
            s.IsMySite = sitecol.Attribute("sitetype") != null && (sitecol.Attribute("sitetype").Value == "usermysite" || sitecol.Attribute("sitetype").Value == "colleague");
            s.DisplayText = sitecol.Attribute("rootwebname").Value;
            s.Description = sitecol.Attribute("description") != null ? sitecol.Attribute("description").Value : string.Empty;
            s.RootWebID = new Guid(sitecol.Attribute("rootwebid").Value);
            s.ID = new Guid(sitecol.Attribute("siteid").Value);
            if (sitecol.Attribute("chtoken") != null)
            {
              s.ChangeToken = sitecol.Attribute("chtoken").Value;
            }
            // Each web-level value comes from the first web descendant that has that attribute.
            // Different attributes can therefore come from different webs.
            if ((sitecol.Descendants("web").Attributes("effectivepermissions").FirstOrDefault()) != null && !string.IsNullOrEmpty(sitecol.Descendants("web").Attributes("effectivepermissions").FirstOrDefault().Value))
            {
              s.EffectiveBasePermissions = (SPBasePermissions)Convert.ToUInt64(sitecol.Descendants("web").Attributes("effectivepermissions").FirstOrDefault().Value);
            }
            else
            {
              s.EffectiveBasePermissions = (SPBasePermissions)long.MaxValue;
            }
            if (sitecol.Descendants("web").Attributes("siteaddress").FirstOrDefault() != null)
            {
              s.FullPathString = sitecol.Descendants("web").Attributes("siteaddress").First().Value;
            }
            long children = 0;
            if (sitecol.Descendants("web").Attributes("children").FirstOrDefault() != null && long.TryParse(sitecol.Descendants("web").Attributes("children").First().Value, out children))
            {
              s.Children = children;
            }
            // The root web keeps its own change token, and the site collection's token becomes its
            // SiteChangeToken.
            string siteChToken = string.Empty;
            if (sitecol.Descendants("web").Attributes("chtoken").FirstOrDefault() != null)
            {
              siteChToken = sitecol.Descendants("web").Attributes("chtoken").FirstOrDefault().Value;
            }

            miveRenWeb rootWeb = new miveRenWeb();
            rootWeb.ID = s.RootWebID;
            rootWeb.SiteID = s.ID;
            rootWeb.FullPathString = s.FullPathString;
            rootWeb.DisplayText = s.DisplayText;
            rootWeb.Description = s.Description;
            rootWeb.Children = s.Children;
            rootWeb.ChangeToken = siteChToken;
            rootWeb.SiteChangeToken = s.ChangeToken;
            rootWeb.EffectiveBasePermissions = s.EffectiveBasePermissions;
            rootWeb.IsLite = false;
            s.RootWeb = rootWeb;
            ret.Add(s);
          }
        }
      }
      catch (Exception)
      {
        throw;
      }
      return ret;
    }
  }
}
