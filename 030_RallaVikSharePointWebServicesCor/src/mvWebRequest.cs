/*
 * Wraps an HttpWebRequest so a request can be authenticated and sent again. Values set through the
 * Method, Accept, ContentType, ContentLength and Body properties are kept in a dictionary and
 * copied by reflection onto the inner request. Extra headers live in their own dictionary and the
 * body is buffered in a MemoryStream. Together these let Recreate build a fresh HttpWebRequest
 * with the same settings. GetResponse authenticates through ServiceAuthenticator, then sends
 * inside ServiceExecutor.Execute, which may call the send delegate twice. When the previous inner
 * request already has a response, the delegate recreates it, then reapplies the headers and
 * replays the buffered body.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Net;
using System.Web.Services.Protocols;

namespace RallaVik.SharePoint.WebServices.Core
{
    /// <summary>
    /// Wrapper for System.Net.HttpWebRequest which enables client authentication and maintains credentials.
    /// </summary>
    public class mvWebRequest : IServiceClient
    {
        /// <summary>
        /// Replaced by Recreate, so no other code should hold on to this instance.
        /// </summary>
        private HttpWebRequest _request;
        /// <summary>
        /// Stays null until GetRequestStream is called. A body is only written to the wire when
        /// this is non-null.
        /// </summary>
        private MemoryStream _requestStream;
        /// <summary>
        /// When set, authentication uses this web path with isWebPath true instead of the request
        /// URI.
        /// </summary>
        private readonly string _webUrl;
        public Uri Url { get; }

        public ICredentials Credentials
        {
            // Credentials and CookieContainer live only on the current inner request, not in
            // _requestProperties, so Recreate does not copy them.
            get => _request.Credentials;
            set => _request.Credentials = value;
        }

        public CookieContainer CookieContainer
        {
            get => _request.CookieContainer;
            set => _request.CookieContainer = value;
        }

        public string AuthorizationHeader { get; set; }

        private readonly Type _requestType = typeof(HttpWebRequest);
        /// <summary>
        /// Only names that match a writable HttpWebRequest property take effect on the inner
        /// request.
        /// </summary>
        private readonly Dictionary<string, object> _requestProperties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, string> _requestHeaders = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        private mvWebRequest(string requestUriString, string webPath = null)
        {
            // Throws InvalidCastException for a URI whose scheme WebRequest.Create does not map to
            // HttpWebRequest.
            _request = (HttpWebRequest)WebRequest.Create(requestUriString);
            _webUrl = webPath;
            Url = new Uri(requestUriString);
        }

        private mvWebRequest(Uri requestUri, string webPath = null)
        {
            _request = (HttpWebRequest)WebRequest.Create(requestUri);
            _webUrl = webPath;
            Url = requestUri;
        }

        public static mvWebRequest Create(string requestUriString)
        {
            return new mvWebRequest(requestUriString);
        }

        public static mvWebRequest Create(Uri requestUri)
        {
            return new mvWebRequest(requestUri);
        }

        public static mvWebRequest Create(string requestUriString, string webPath)
        {
            return new mvWebRequest(requestUriString, webPath);
        }

        public static mvWebRequest CreateGET(string requestUriString, string webPath)
        {
            // The object initializer runs the property setters after construction, and each setter
            // records its value and applies it to the inner request at once.
            return new mvWebRequest(requestUriString, webPath)
            {
                Method = "GET",
                Accept = "application/atom+xml",
                ContentType = "application/atom+xml;type=entry"
            };
        }

        public static mvWebRequest CreateJSONGET(string requestUriString, string webPath)
        {
            return new mvWebRequest(requestUriString, webPath)
            {
                Method = "GET",
                Accept = "application/json; odata=verbose",
                ContentType = "application/json; odata=verbose",
                Headers = { ["Accept-Encoding"] = "gzip" }
            };
        }

        public static mvWebRequest CreateJSONGETNoCompression(string requestUriString, string webPath)
        {
            return new mvWebRequest(requestUriString, webPath)
            {
                Method = "GET",
                Accept = "application/json; odata=verbose",
                ContentType = "application/json; odata=verbose",
            };
        }

        public static mvWebRequest CreateJSONGETMinimalNoCompression(string requestUriString, string webPath)
        {
            return new mvWebRequest(requestUriString, webPath)
            {
                Method = "GET",
                Accept = "application/json; odata=nometadata",
                ContentType = "application/json; odata=nometadata",
            };
        }

        public static mvWebRequest CreateJSONGETMinimal(string requestUriString, string webPath)
        {
            return new mvWebRequest(requestUriString, webPath)
            {
                Method = "GET",
                Accept = "application/json; odata=nometadata",
                ContentType = "application/json; odata=nometadata",
                Headers = { ["Accept-Encoding"] = "gzip" }
            };
        }

        public static mvWebRequest CreatePOST(string requestUriString, string webPath, string digest)
        {
            return new mvWebRequest(requestUriString, webPath)
            {
                Method = "POST",
                Accept = "application/atom+xml",
                ContentType = "application/json;odata=verbose",
                Headers = { ["X-RequestDigest"] = digest }
            };
        }

        /// <summary>
        /// Recreates the underlying <see cref="HttpWebRequest"/>, copying the public properties over. Use this method 
        /// to reinitialize the request if it failed partway through.
        /// </summary>
        public void Recreate()
        {
            // Builds a new request for the same URI and reapplies only the stored property values.
            // Headers are reapplied later by GetResponse.
            _request = (HttpWebRequest)WebRequest.Create(_request.RequestUri);
            ApplyRequestProperties();
        }

        /// <summary>
        /// Opens a MemoryStream which contains the entire data to-be-submitted in the HTTP request,
        /// except HTTP headers. The underlying HttpWebRequest's GetRequestStream method is not called
        /// until GetResponse is called. No authentication methods are invoked until GetResponse is called.
        /// </summary>
        /// <returns></returns>
        public Stream GetRequestStream()
        {
            // Created lazily, and every call returns the same stream. Writes are held in memory
            // until GetResponse copies them.
            if (_requestStream == null)
            {
                _requestStream = new MemoryStream();
            }
            return _requestStream;
        }

        /// <summary>
        /// Authenticates the request and returns a WebResponse.
        /// </summary>
        /// <returns>The response as a WebResponse.</returns>
        public WebResponse GetResponse()
        {
            // Authenticates before the first attempt. The resulting path goes to Execute, which
            // uses it for its reauthentication checks.
            EnsureAuthenticated(out string path);
            return ServiceExecutor.Execute(path, this, () =>
            {
                // A sent HttpWebRequest cannot be sent again. This is true on ServiceExecutor's
                // retry or on a second GetResponse call, so a fresh request is built first.
                if (_request.HaveResponse)
                {
                    // The HttpWebRequest retrieved a response already, do not reuse
                    Recreate();
                    EnsureAuthenticated(out path); // full cycle
                }

                // Headers are copied on every attempt because a recreated request starts without
                // them.
                if (Headers.Count > 0)
                {
                    foreach (KeyValuePair<string, string> header in Headers)
                    {
                        ((NameValueCollection)_request.Headers)[header.Key] = header.Value;
                    }
                }

                // copy the buffered request body
                if (_requestStream != null)
                {
                    var stream = _request.GetRequestStream();
                    // Rewinding to 0 replays the full buffered body on each attempt. The buffer
                    // itself stays open until Dispose.
                    _requestStream.Position = 0;
                    _requestStream.CopyTo(stream);
                    // The request stream is closed before GetResponse so the body is complete when
                    // the request is sent.
                    stream.Close();
                }

                return _request.GetResponse();
            }, !string.IsNullOrEmpty(_webUrl));
        }

        /// <summary>
        /// Picks the web path when one was given, otherwise the full request URI. It then applies
        /// ConfigureRequest to the current inner request, so it must run again after any Recreate.
        /// </summary>
        private void EnsureAuthenticated(out string path)
        {
            if (!string.IsNullOrEmpty(_webUrl))
            {
                path = _webUrl;
                ServiceAuthenticator.EnsureAuthenticated(path, this, true);
            }
            else
            {
                path = _request.RequestUri.ToString();
                ServiceAuthenticator.EnsureAuthenticated(path, this);
            }
            this.ConfigureRequest(_request);
        }

        /// <summary>
        /// Disposes only the buffered body. The inner request and any response are left to the
        /// caller.
        /// </summary>
        public void Dispose() => _requestStream?.Dispose();

        public Dictionary<string, string> Headers => _requestHeaders;

        public string Method
        {
            get => GetRequestProperty<string>("Method");
            set => EnsureRequestProperty("Method", value);
        }

        public string Accept
        {
            get => GetRequestProperty<string>("Accept");
            set => EnsureRequestProperty("Accept", value);
        }

        public string Body
        {
            get => GetRequestProperty<string>("Body");
            set => EnsureRequestProperty("Body", value);
        }

        public string ContentType
        {
            get => GetRequestProperty<string>("ContentType");
            set => EnsureRequestProperty("ContentType", value);
        }

        public long ContentLength
        {
            get => GetRequestProperty<long>("ContentLength");
            set => EnsureRequestProperty("ContentLength", value);
        }

        private T GetRequestProperty<T>(string name)
        {
            // A missing name returns default(T): null for the string properties and 0 for
            // ContentLength. A stored value of another type makes the cast throw.
            if (!_requestProperties.ContainsKey(name))
            {
                return default;
            }
            return (T)_requestProperties[name];
        }
        private void EnsureRequestProperty<T>(string name, T value)
        {
            if (!_requestProperties.ContainsKey(name))
            {
                _requestProperties.Add(name, value);
            }
            else
            {
                _requestProperties[name] = value;
            }
            // Applies to the current request at once and stays recorded, so Recreate can apply it
            // again.
            ApplyRequestProperty(name, value);
        }

        private void ApplyRequestProperties()
        {
            var properties = _requestProperties;
            foreach (KeyValuePair<string, object> property in properties)
            {
                ApplyRequestProperty(property.Key, property.Value);
            }
        }

        private void ApplyRequestProperty(string name, object value)
        {
            // The name is looked up exactly on HttpWebRequest. An unknown or read-only name is
            // skipped silently but still kept in the dictionary.
            var propertyInfo = _requestType.GetProperty(name);
            if (propertyInfo != null && propertyInfo.CanWrite)
            {
                propertyInfo.SetValue(_request, value, null);
            }
        }
    }
}
