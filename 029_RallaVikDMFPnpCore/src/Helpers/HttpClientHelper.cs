/*
 * Queries the SharePoint REST API over HTTP for a site collection's root URL, for whether a site,
 * folder or list exists, for the group ID in the property bag, for request context info and for
 * hub sites. Each method asks the injected factory for a client bound to the target URL, sets
 * verbose OData JSON headers, sends one request and blocks until it completes. It then either maps
 * the status code to a result or reads the body and deserializes it through JsonWrapper, whose d
 * member holds the payload as verbose OData nests it. Failures, including the helper's own
 * status-code exceptions, are rewrapped as ProvisioningException naming the method and its
 * arguments.
 */
using RallaVik.DMF.PnpCore.Domain.Rest;
using RallaVik.Solutions.Provisioning.Interfaces;
using Microsoft.SharePoint.Client;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Reflection;

namespace RallaVik.DMF.PnpCore.Helpers
{
  public class HttpClientHelper
  {
    /// <summary>
    /// Supplies a fresh HttpClient per call, keyed by the URL being queried; it is set only by the
    /// constructor and is readonly.
    /// </summary>
    private readonly IHttpClientFactory HttpClientFactory;

    public HttpClientHelper(IHttpClientFactory httpClientFactory)
    {
      HttpClientFactory = httpClientFactory;
    }

    /// <summary>
    /// Asks the server for the URL of the root web of the site collection that contains webPath.
    /// Only a 200 response yields a value, and any other status throws.
    /// </summary>
    public string GetSiteCollectionUrl(string webPath)
    {
      try
      {
        HttpClient httpClient = HttpClientFactory.CreateSharePointClient(webPath);
        httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
        httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");

        var requestUrl = webPath + "/_api/site/RootWeb/Url";
        HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
        using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
        if (response.StatusCode == HttpStatusCode.OK)
        {
          using StreamReader streamReader = new StreamReader(response.Content.ReadAsStreamAsync().GetAwaiter().GetResult());
          string result = streamReader.ReadToEnd();
          // Verbose OData wraps the payload in a d object, so the URL is read from d.Url rather
          // than from the top level.
          return JsonConvert.DeserializeObject<JsonWrapper<RestWeb>>(result).d.Url;
        }

        // This is thrown inside the try, so the catch below wraps it again and callers see this
        // text appended to the method-level message.
        throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered.", response.StatusCode));
      }
      catch (Exception ex)
      {
        // MethodBase.GetCurrentMethod().Name supplies the method name at runtime for the message.
        throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(webUrl:'" + webPath + "') failed. " + ex.Message, ex);
      }
    }

    /// <summary>
    /// Probes a URL with a small GET of the web title. 200 and 403 both count as existing, since a
    /// denied request still addressed something at that URL; 404 counts as missing, and any other
    /// status, for example 401 or 500, throws rather than guessing.
    /// </summary>
    public bool DoesSiteExist(string siteUrl)
    {
      try
      {
        HttpClient httpClient = HttpClientFactory.CreateSharePointClient(siteUrl);
        httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
        httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");

        var requestUrl = siteUrl + "/_api/web/title";
        HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
        using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
        switch (response.StatusCode)
        {
          case HttpStatusCode.OK:
          case HttpStatusCode.Forbidden:
            return true;
          case HttpStatusCode.NotFound:
            return false;
          default:
            throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered.", response.StatusCode));
        }
      }
      catch (Exception ex)
      {
        throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "') failed. " + ex.Message, ex);
      }
    }

    public bool DoesLibraryExist(string siteUrl, string libraryServerRelativeUrl)
    {
      try
      {
        HttpClient httpClient = HttpClientFactory.CreateSharePointClient(siteUrl);

        // The path is passed through the @v alias as an OData string literal, so single quotes are
        // doubled: a folder named Bob's Docs is sent as 'Bob''s Docs'. A null path becomes an
        // empty literal.
        var requestUrl = siteUrl + "/_api/web/GetFolderByServerRelativeUrl(@v)/Properties?@v='" + (libraryServerRelativeUrl ?? string.Empty).Replace("'", "''") + "'";
        httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
        httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");
        HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
        using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
        // Uses the same status mapping as DoesSiteExist: 200 or 403 means the folder exists, 404
        // means it does not, and anything else throws.
        switch (response.StatusCode)
        {
          case HttpStatusCode.OK:
          case HttpStatusCode.Forbidden:
            return true;
          case HttpStatusCode.NotFound:
            return false;
          default:
            throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered.", response.StatusCode));
        }
      }
      catch (Exception ex)
      {
        throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "', libraryServerRelativeUrl='" + libraryServerRelativeUrl +  "') failed. " + ex.Message, ex);
      }
    }

    internal bool DoesLibraryTitleExist(string siteUrl, string title)
    {
      try
      {
        HttpClient httpClient = HttpClientFactory.CreateSharePointClient(siteUrl);

        // The title is embedded in GetByTitle('...') with single quotes doubled, the same escaping
        // as the folder path; a null title queries an empty title.
        var requestUrl = siteUrl + "/_api/Lists/GetByTitle('" + (title ?? string.Empty).Replace("'", "''") + "')";
        httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
        httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");
        HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
        using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
        switch (response.StatusCode)
        {
          case HttpStatusCode.OK:
          case HttpStatusCode.Forbidden:
            return true;
          case HttpStatusCode.NotFound:
            return false;
          default:
            throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered.", response.StatusCode));
        }
      }
      catch (Exception ex)
      {
        throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteUrl:'" + siteUrl + "', title='" + title + "') failed. " + ex.Message, ex);
      }
    }

    /// <summary>
    /// Reads every property of the site collection's root web and returns the GroupId that
    /// RestGroupPropertyBag deserializes from them. Any status other than 200 throws.
    /// </summary>
    internal string GetGroupIdFromSiteCollectionPropertyBag(string siteCollectionUrl)
    {
      try
      {
        HttpClient httpClient = HttpClientFactory.CreateSharePointClient(siteCollectionUrl);
        httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
        httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");

        var requestUrl = siteCollectionUrl + "/_api/web/allproperties";
        HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
        using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
        if (response.StatusCode == HttpStatusCode.OK)
        {
          using StreamReader streamReader = new StreamReader(response.Content.ReadAsStreamAsync().GetAwaiter().GetResult());
          string result = streamReader.ReadToEnd();
          return JsonConvert.DeserializeObject<JsonWrapper<RestGroupPropertyBag>>(result).d.GroupId;
        }

        throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered.", response.StatusCode));
      }
      catch (Exception ex)
      {
        throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + ")(siteCollectionUrl:'" + siteCollectionUrl + "') failed. " + ex.Message, ex);
      }
    }

    /// <summary>
    /// Obsolete with error set to true, so any direct call is a compile error. Unlike the other
    /// methods it has no catch, so failures propagate unwrapped.
    /// </summary>
    [Obsolete("GetGroupIdFromHiddenTenantList is deprecated, please use GetGroupIdFromSiteCollectionPropertyBag instead.", true)]
    internal string GetGroupIdFromHiddenTenantList(string adminUrl, string siteCollectionUrl)
    {
      HttpClient httpClient = HttpClientFactory.CreateSharePointClient(adminUrl);
      httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
      httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");

      var requestUrl = adminUrl + "/_api/web/lists/GetByTitle('DO_NOT_DELETE_SPLIST_TENANTADMIN_AGGREGATED_SITECOLLECTIONS')/items?$filter=IsGroupConnected eq 1 and SiteUrl eq '" + siteCollectionUrl + "'&$select=Title,GroupId,SiteUrl,SiteId";
      HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
      using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
      if (response.StatusCode == HttpStatusCode.OK)
      {
        using StreamReader streamReader = new StreamReader(response.Content.ReadAsStreamAsync().GetAwaiter().GetResult());
        string result = streamReader.ReadToEnd();
        var json = JsonConvert.DeserializeObject<JsonWrapper<RestGroups>>(result);
        // If no item matches both filter conditions, the group-connected flag and the exact site
        // URL, the method returns null; otherwise it uses the first match's GroupId.
        if (json.d.Results.Count == 0)
        {
          return null;
        }

        return json.d.Results[0].GroupId;
      }

      throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered.", response.StatusCode));
    }

    /// <summary>
    /// POSTs to /_api/contextinfo and returns the raw JSON body without parsing it, leaving field
    /// extraction to the caller.
    /// </summary>
    internal string GetContextInfo(string url)
    {
      try
      {
        HttpClient httpClient = HttpClientFactory.CreateSharePointClient(url);
        httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
        httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");

        // EscapeUriString percent-encodes characters such as spaces, so a path containing Team
        // Site is sent as Team%20Site. The other methods join the URL unescaped.
        string requestUrl = Uri.EscapeUriString(url) + "/_api/contextinfo";
        HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, requestUrl);
        using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
        if (response.StatusCode == HttpStatusCode.OK)
        {
          using StreamReader streamReader = new StreamReader(response.Content.ReadAsStreamAsync().GetAwaiter().GetResult());
          return streamReader.ReadToEnd();
        }

        throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered.", response.StatusCode));
      }
      catch (Exception ex)
      {
        throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(url:'" + url + "') failed. " + ex.Message, ex);
      }
    }

    /// <summary>
    /// Fetches /_api/HubSites and returns the Results list from the d wrapper as it arrives;
    /// SharePointHelper.GetHubSites filters it afterwards.
    /// </summary>
    public List<RestHubSite> GetHubSites(string webApplicationUrl)
    {
      try
      {
        HttpClient httpClient = HttpClientFactory.CreateSharePointClient(webApplicationUrl);

        httpClient.DefaultRequestHeaders.Add("Accept", "application/json;odata=verbose");
        httpClient.DefaultRequestHeaders.Add("ContentType", "application/json;odata=verbose");

        var requestUrl = webApplicationUrl + "/_api/HubSites";
        HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, requestUrl);
        using HttpResponseMessage response = httpClient.SendAsync(request).GetAwaiter().GetResult();
        if (response.StatusCode == HttpStatusCode.OK)
        {
          using StreamReader streamReader = new StreamReader(response.Content.ReadAsStreamAsync().GetAwaiter().GetResult());
          string result = streamReader.ReadToEnd();
          var json = JsonConvert.DeserializeObject<JsonWrapper<RestHubSites>>(result);
          return json.d.Results;
        }

        throw new ProvisioningException(string.Format("HTTP status code of '{0}' encountered", response.StatusCode));
      }
      catch (Exception ex)
      {
        throw new ProvisioningException(MethodBase.GetCurrentMethod().Name + "(siteCollectionUrl:'" + webApplicationUrl + "') failed " + ex.Message, ex);
      }
    }
  }
}
