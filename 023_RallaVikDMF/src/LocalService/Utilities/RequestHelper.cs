using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Net;
using System.Linq;
using System.Xml.Linq;
using System.Collections.Generic;
using System.Xml.Serialization;
using System.IO.Compression;
using System.Threading.Tasks;
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.DMF.ServiceTypes.Rest;
using Newtonsoft.Json;

namespace RallaVik.DMF.LocalService.Utilities
{
    /// <summary>
    /// Static helper for every GET and POST to the server's web API. Failures are logged under a
    /// per-request Guid, and POST digests are cached per web URL in a single shared cache.
    /// </summary>
    public static class RequestHelper
    {
        // Implements a thread-safe singleton on the FormDigestCache class.
        private static readonly FormDigestCache s_digestCache;

        #region Constructors

        /// <summary>
        /// Static Constructor. Initializes a new instance of RequestHelper.
        /// </summary>
        static RequestHelper()
        {
            // Creates a new FormDigestCache object using a thread-safe implementation
            // of the singleton pattern on the FormDigestCache type.
            s_digestCache = new FormDigestCache();

            // This prevents an issue with the local SQLite cache duplicating the timezone.
            // For example, when the time zone is EST and the new datetime being set is "2016-08-01T11:00:00.0000000-05:00",
            // if you request the same object from the cache, the datetime returned is "2016-08-01T11:00:00.0000000-05:00-05:00"
            Newtonsoft.Json.JsonConvert.DefaultSettings = () => new Newtonsoft.Json.JsonSerializerSettings
            {
                DateParseHandling = Newtonsoft.Json.DateParseHandling.None
            };
        }

        private static void CheckUrlLength(System.Uri uri, Guid requestId)
        {
            // 2083 characters is the full-URL limit checked here. Longer URLs only cause a
            // warning, and the request is still sent.
            if (uri.AbsoluteUri.Length >= 2083)
            {
                DMFUtilities.Trace.WriteWarning($"RequestId:{requestId} has exceeded the URL limit of 2083 characters. Request may not return expected results. AbsoluteUri:{uri.AbsoluteUri}");
            }

            // The path alone is checked separately against 2048 characters.
            if (uri.AbsolutePath.Length >= 2048)
            {
                DMFUtilities.Trace.WriteWarning($"RequestId:{requestId} has exceeded the URL Path limit of 2048 characters. Request may not return expected results. AbsoluteUri:{uri.AbsoluteUri}");
            }
        }

        #endregion Constructors

        #region Private Methods

        /// <summary>
        /// Receives an Xml HTTP/2 response from the specified url.
        /// </summary>
        /// <param name="requestUrl">The URL to send an Xml HTTP/2 request to.</param>
        /// <param name="webUrl">The web URL.</param>
        /// <returns>An Xml HTTP/2 response from the specified url...</returns>
        public static XDocument GetXmlRequestData(string requestUrl, string webUrl)
        {
            // Create a new Guid which will be used to trace the request.
            var requestId = Guid.NewGuid();

            return GetXmlRequestData(requestUrl, webUrl, true, requestId);
        }

        /// <summary>
        /// Receives an Xml HTTP/2 response from the specified url.
        /// </summary>
        /// <param name="requestUrl">The URL to send an Xml HTTP/2 request to.</param>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="silentExceptions">Determines if silent exceptions should be used.</param>
        /// <param name="requestId">A unique identifier used for tracing.</param>
        /// <returns>An Xml HTTP/2 response from the specified url....</returns>
        /// <remarks>
        /// EVERY request made is made with the "application/atom+xml" headers.
        /// </remarks>
        public static XDocument GetXmlRequestData(string requestUrl, string webUrl, bool silentExceptions, Guid requestId)
        {
            return GetXmlRequestData<XDocument>(requestUrl, webUrl, silentExceptions, requestId);
        }

        /// <summary>
        /// T must be a reference type because the result is cast with "as". A reply that is not a T
        /// comes back as null.
        /// </summary>
        public static T GetXmlRequestData<T>(string requestUrl, string webUrl, bool silentExceptions, Guid requestId) where T : class
        {
            try
            {
                DMFUtilities.Trace.WriteInformation($"Sending Request RequestId:{requestId} Url:\"{requestUrl}\"");

                // Create a new Request instance using the specified parameters.
                var request = mvWebRequest.CreateGET(requestUrl, webUrl);
                // The method is set explicitly even for a GET-created request.
                request.Method = "GET";

                // We have to set the Accept and Content Type so the service returns
                // a result, otherwise we'll get just a 406 Not Acceptable result.
                request.Accept = "application/atom+xml";
                // The content type is sent on a GET only so the service returns a result rather
                // than 406.
                request.ContentType = "application/atom+xml;type=entry";

                // The response and its stream are disposed inside DeserializeXmlResponseData.
                return DeserializeXmlResponseData<T>(request, requestId, requestUrl);
            }
            catch (WebException webEx)
            {
                // The error body is cached by request id before the exception is swallowed or
                // rethrown.
                HandleWebException(webEx, requestId, requestUrl);
                // In silent mode every failure, HTTP or otherwise, becomes null.
                if (silentExceptions)
                    return null;

                throw;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Could not get XML request data. Turn on Information Logging for more info RequestId:{requestId} Message:\"{ex.Message}\"");
                if (silentExceptions)
                    return null;

                throw;
            }
        }

        public static XDocument GetXmlPostRequestData(string requestUrl, string webUrl, string content)
        {
            // Create a new Guid which will be used to trace the request.
            var requestId = Guid.NewGuid();

            return GetXmlPostRequestData(requestUrl, webUrl, content, true, requestId);
        }

        public static XDocument GetXmlPostRequestData(string requestUrl, string webUrl, string content, bool silentExceptions, Guid requestId)
        {
            try
            {
                // If the digest lookup fails, an empty digest is used and the POST is still sent.
                var digest = GetDigest(webUrl, requestId);

                DMFUtilities.Trace.WriteInformation($"Sending Post Request RequestId:{requestId} Url:\"{requestUrl}\"");

                var webRequest = mvWebRequest.CreatePOST(requestUrl, webUrl, digest);
                webRequest.Body = content;

                // ContentLength must be the UTF-8 byte count, not the character count. For
                // example, "é" is one character but two bytes.
                var postBytes = Encoding.UTF8.GetBytes(content);
                webRequest.ContentLength = postBytes.Length;

                using (var stream = webRequest.GetRequestStream())
                {
                    // Write the body of the message to the POST stream requested.
                    stream.Write(postBytes, 0, postBytes.Length);
                    // The content and accept types are set after the body is written, just before
                    // the response is requested.
                    stream.Seek(0, SeekOrigin.Begin);
                    webRequest.ContentType = "application/atom+xml";
                    webRequest.Accept = "application/atom+xml;type=entry";
                    webRequest.Body = content;

                    // The response is read inside the using block, so the request stream is
                    // disposed only after the reply has been deserialized.
                    return DeserializeXmlResponseData<XDocument>(webRequest, requestId, requestUrl);
                }
            }
            catch (WebException webEx)
            {
                HandleWebException(webEx, requestId, requestUrl);
                if (silentExceptions)
                    return null;

                throw;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Could not get XML Post request data. Turn on Information Logging for more info RequestId:{requestId} Message:\"{ex.Message}\"");
                if (silentExceptions)
                    return null;

                throw;
            }
        }

        /// <summary>
        /// Deserializes the response content and returns a serialized object.
        /// </summary>
        /// <typeparam name="T">Type for the HTTP/2 response.</typeparam>
        /// <param name="webRequest">The custom web request to be used to deserialize the specified type.</param>
        /// <param name="requestId">A unique identifier used for tracing.</param>
        /// <param name="requestUrl">The request URL. Used when the response is returned as an XDocument to remove illegal xml characters. The request URL is used for trace logging when an illegal character is removed.</param>
        /// <returns>An object of the specified type.</returns>
        /// <remarks>
        /// EVERY request made is made with the "application/atom+xml" headers.
        /// </remarks>
        private static T DeserializeXmlResponseData<T>(mvWebRequest webRequest, Guid requestId, string requestUrl)
            where T : class
        {
            // Get the HTTP/2 response for the request that was submitted.
            using (var request = (HttpWebResponse)webRequest.GetResponse())
            {
                using (var stream = GetResponseStream(request, requestId))
                {
                    DMFUtilities.Trace.WriteInformation($"Loading Request Response Data Id:{requestId}");

                    if (typeof(T) == typeof(XDocument))
                    {
                        // Only XDocument goes through illegal-character cleaning. Other types use
                        // XmlSerializer on the raw stream.
                        return LoadResponseXDocument(stream, requestUrl) as T;
                    }
                    #region Serialize Any Custom Type
                    else
                    {
                        // Serialize any object that was submitted.
                        var serializer = new XmlSerializer(typeof(T));
                        // A root element that does not match T makes XmlSerializer throw, which
                        // the callers' catch blocks log.
                        return serializer.Deserialize(stream) as T;
                    }
                    #endregion Serialize Any Custom Type
                }
            }
        }

        /// <summary>
        /// Replaces character data that would cause a serialization error with an empty
        /// string that will deserialize a <see cref="T:System.Xml.Linq.XDocument" />.
        /// </summary>
        /// <param name="stream">XML document data.</param>
        /// <param name="url">Request URL.</param>
        /// <returns>XDocument.</returns>
        internal static XDocument LoadResponseXDocument(this Stream stream, string url = null)
        {
            // CheckCharacters is off so that illegal characters do not abort the load. They are
            // stripped from the text nodes afterwards. A DTD in the reply makes the reader throw.
            var xmlReaderSettings = new XmlReaderSettings
            {
                CheckCharacters = false, // Defaults to true
                DtdProcessing = DtdProcessing.Prohibit
            };

            XDocument xdocument;
            using (var reader = XmlReader.Create(stream, xmlReaderSettings))
            {
                // The reader is disposed once loading finishes, and the XDocument holds the full
                // tree in memory.
                xdocument = XDocument.Load(reader, LoadOptions.None);
            }

            // Iterate over each XText node in the xDocument and clean the string value
            // of any characters which the XmlReader won't accept AKA illegal characters.
            foreach (var xText in xdocument.DescendantNodes().OfType<XText>().ToList())
            {
                var xTextValue = xText.Value;
                var cleanedValue = RemoveIllegalXmlChars(xTextValue);

                // If any illegal characters were removed, write to the diagnostic log.
                if (!ReferenceEquals(cleanedValue, xTextValue))
                {
                    // The warning is written once per changed text node, and names the parent
                    // element when there is one.
                    DMFUtilities.Trace.WriteWarning("Removed illegal XML characters from element \"" + xText.Parent?.Name.LocalName
                                                    + "\" Url:" + url);
                    // The node's value is replaced only when RemoveIllegalXmlChars returned a new
                    // string.
                    xText.Value = cleanedValue;
                }
            }

            // The returned document has no characters left that XML 1.0 forbids.
            return xdocument;
        }

        /// <summary>
        /// Removes the illegal XML chars by copying to a new string without any illegal chars.
        /// </summary>
        /// <param name="value">XML data value.</param>
        /// <returns>Cleared XML data value.</returns>
        private static string RemoveIllegalXmlChars(string value)
        {
            // When nothing needs removing, the same string instance is returned.
            // LoadResponseXDocument relies on this by using ReferenceEquals to detect a change.
            if (string.IsNullOrEmpty(value) || !value.Any((Func<char, bool>)IsIllegalXmlChar))
            {
                return value;
            }

            var stringBuilder = new StringBuilder(value.Length);
            foreach (var ch in value)
            {
                // Vertical tab (11) and form feed (12) become line feeds rather than being
                // dropped, so the text keeps its line breaks. For example, "a\vb" becomes "a\nb".
                if (ch == 11 || ch == 12)
                {
                    stringBuilder.Append('\n');
                }
                else if (!IsIllegalXmlChar(ch))
                {
                    stringBuilder.Append(ch);
                }
            }

            return stringBuilder.ToString();
        }

        /// <summary> 
        /// Determines if a character is an illegal Xml character. 
        /// </summary>
        /// <param name="character"></param>
        /// <returns></returns>
        private static bool IsIllegalXmlChar(char character)
        {
            // Only 16-bit code units are tested here. Characters above U+FFFF arrive as surrogate
            // pairs, which fall in the allowed range and are kept.
            return // Valid means: #x9 | #xA | #xD | [#x20-#xD7FF] | [#xE000-#xFFFD] | [#x10000-#x10FFFF]
                ((character < 32) && (character != 9) && (character != 10) && (character != 13))
                || (character == 65534) || (character == 65535);
        }

        /// <summary>
        /// Receives an Json HTTP/2 response from the specified url.
        /// </summary>
        /// <param name="requestUrl">The URL to send an Xml HTTP/2 request to.</param>
        /// <param name="webUrl">The web URL.</param>
        /// <param name="silentExceptions">Determines if silent exceptions should be used.</param>
        /// <param name="requestId">A unique identifier used for tracing.</param>
        /// <returns>A Json HTTP/2 response from the specified url...</returns>
        /// <remarks>
        /// EVERY request made is made with the "application/json;odata=verbose" headers.
        /// </remarks>
        public static Task<T> GetJsonRequestDataAsync<T>(string requestUrl, string webUrl, bool silentExceptions = false, Guid requestId = default)
        {
            // This runs the synchronous call on a thread-pool thread. The silentExceptions
            // handling is unchanged.
            return Task.Run(() => GetJsonRequestData<T>(requestUrl, webUrl, silentExceptions, requestId));
        }

        public static T GetJsonRequestData<T>(string requestUrl, string webUrl, bool silentExceptions = false, Guid requestId = default)
        {
            try
            {
                DMFUtilities.Trace.WriteInformation($"Sending Request RequestId:{requestId} Url:\"{requestUrl}\"");

                // Create a new web request using the specified parameters.
                var request = mvWebRequest.CreateJSONGET(requestUrl, webUrl);

                // The request accept headers cannot be null or the request will fail.
                request.Accept = GetJsonAcceptRequestHeaders(requestUrl, requestId);

                // Check URL Length for potential 414 errors.
                CheckUrlLength(request.Url, requestId);

                // Get a new HttpWebResponse for the request object.
                using (var response = (HttpWebResponse)request.GetResponse()) 
                    return DeserializeJsonResponseData<T>(response, requestId);
            }
            catch (WebException webEx)
            {
                HandleWebException(webEx, requestId, requestUrl);
                // For value types, default(T) is indistinguishable from a real zero result.
                if (silentExceptions)
                    return default(T);

                throw;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"Could not get JSON request data. Turn on Information Logging for more info RequestId:{requestId} Exception Message:\"{ex.Message}\"");
                if (silentExceptions)
                    return default(T);

                throw;
            }
        }

        public static T GetJsonRequestData<T>(string requestUrl, string webUrl)
        {
            // Create a new Guid which will be used to trace the request.
            var requestId = Guid.NewGuid();

            // The short overloads always run silently, so failures return null or default(T) and
            // are never thrown.
            return GetJsonRequestData<T>(requestUrl, webUrl, true, requestId);
        }

        public static T GetJsonPostRequestData<T>(string requestUrl, string webUrl, string content, bool silentExceptions = false, Guid requestId = default)
        {
            var digest = GetDigest(webUrl, requestId);
            // The regular JSON POST never sends MERGE.
            return GetJsonPostRequestData<T>(requestUrl, webUrl, content, digest, silentExceptions, false, requestId);
        }

        private static T GetJsonPostRequestData<T>(string requestUrl, string webUrl, string content, string digest, bool silentExceptions, bool isMerge, Guid requestId)
        {
            try
            {
                DMFUtilities.Trace.WriteInformation($"Sending Post Request RequestId:{requestId} Url:\"{requestUrl}\"");

                // Create a new web request using the specified parameters.
                var request = mvWebRequest.CreatePOST(requestUrl, webUrl, digest);
                request.Body = content;

                // Convert the request body to a byte array and get the content length.
                var postBytes = Encoding.UTF8.GetBytes(content);
                // This is the byte length computed above. Setting it from content.Length would
                // truncate or pad non-ASCII bodies.
                request.ContentLength = postBytes.Length;
                request.ContentType = "application/json; odata=verbose";

                // "application/json;odata=nometadata" is requested unless $select=fields is in the query.
                // No reason to return metadata the details in these queries.
                request.Accept = GetJsonAcceptRequestHeaders(requestUrl, requestId);

                // Check URL Length for potential 414 errors.
                CheckUrlLength(request.Url, requestId);

                // Add the Accept-Encoding GZip to the HTTP/2 request header, it's like Accept but encodes the response stream.
                if (!request.Headers.ContainsKey("Accept-Encoding"))
                    request.Headers.Add("Accept-Encoding", "gzip");

                // The body is written before the method and headers are changed for MERGE. This
                // follows the order the request object is built in.
                using (var stream = request.GetRequestStream())
                {
                    // Write the body of the message to the POST stream requested.
                    stream.Write(postBytes, 0, postBytes.Length);
                    // The reset to position 0 and the repeated Body assignment come after the
                    // write, and the response is read afterwards.
                    stream.Seek(0, SeekOrigin.Begin);
                    request.Body = content;

                    // If the request is a patch request, make a small adjustment on how we post.
                    if (isMerge)
                    {
                        // Have to change method type because .Net doesn't recognize the MERGE
                        // http post action type.
                        request.Method = "MERGE";

                        // Add the If-Match header to the request so the list item will be updated.
                        request.Headers.Add("If-Match", "*");
                    }

                    // Get a new HttpWebResponse for the request object.
                    using (var response = (HttpWebResponse)request.GetResponse()) 
                        return DeserializeJsonResponseData<T>(response, requestId);
                }
            }
            catch (WebException webEx)
            {
                HandleWebException(webEx, requestId, requestUrl);
                if (silentExceptions)
                    return default(T);

                throw;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"Could not get JSON Post request data. Turn on Information Logging for more info RequestId:{requestId} Message:\"{ex.Message}\" ObjectType:{typeof(T)}");
                if (silentExceptions)
                    return default(T);
                throw;
            }
        }

        public static T GetJsonPostRequestData<T>(string requestUrl, string webUrl, string content)
        {
            // Create a new Guid which will be used to trace the request.
            var requestId = Guid.NewGuid();

            return GetJsonPostRequestData<T>(requestUrl, webUrl, content, true, requestId);
        }

        /// <summary>
        /// Handles a webexception by noting useful information in the trace log.
        /// </summary>
        /// <param name="webEx">The webexception object.</param>
        /// <param name="requestId">The originating request id.</param>
        /// <param name="requestUrl">The originating request URL.</param>
        private static void HandleWebException(WebException webEx, Guid requestId, string requestUrl)
        {
            // Only protocol errors carry an HTTP response with a body to read. Timeouts, DNS
            // failures and similar errors are logged by status alone.
            if (webEx.Status != WebExceptionStatus.ProtocolError
                || !(webEx.Response is HttpWebResponse webResponse))
            {
                DMFUtilities.Trace.WriteError(
                    $"An unknown Web exception during request RequestId:{requestId} Web Status:{webEx.Status}");
                return;
            }

            // This stays empty if reading the body fails, so the log line below is still written.
            string responseBody = string.Empty;
            try
            {
                // The body may be gzip-compressed. GetResponseString handles that through
                // GetResponseStream.
                responseBody = GetResponseString(webResponse, requestId);
                if (!string.IsNullOrWhiteSpace(responseBody))
                {
                    // The error body is cached for five minutes under a key built from the request
                    // id. GetRestErrorMessage can therefore read it back only with the same Guid
                    // and only within that window.
                    LocalServiceCache.Default.Set($"{CacheStore.RestRequestErrorResponse}_{requestId}", responseBody, DateTimeOffset.Now.AddMinutes(5));
                }
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
            }
            DMFUtilities.Trace.WriteError(
                $"A \"{webResponse.StatusCode:F}\" Web exception during request RequestId:{requestId} StatusDescription:{webResponse.StatusDescription} RequestUrl:{requestUrl} WebExceptionBody:{responseBody}");
        }

        /// <summary>
        /// The requestId must be the same Guid that was passed to the failing request.
        /// </summary>
        internal static OdataError GetRestErrorMessage(Guid requestId)
        {
            try
            {
                string errorResponse;
                // The key here must match the one built in HandleWebException.
                if (LocalServiceCache.Default.TryGetValue($"{CacheStore.RestRequestErrorResponse}_{requestId}", out errorResponse))
                {
                    var errorWrapper = JsonConvert.DeserializeObject<ErrorWrapper>(errorResponse);
                    return errorWrapper.OdataError;
                }

                // A missing or expired cache entry yields an empty OdataError rather than null.
                return new OdataError();            
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(ex);
                // A body that is not valid JSON also yields an empty OdataError.
                return new OdataError();
            }
        }


        /// <summary>
        /// Deserializes JSON response data.
        /// </summary>
        /// <typeparam name="T">Type of response data.</typeparam>
        /// <param name="response">Web response object.</param>
        /// <param name="requestId">ID to trace the request.</param>
        /// <returns>Object of the specified type.</returns>
        private static T DeserializeJsonResponseData<T>(HttpWebResponse response, Guid requestId)
        {
            string responseString = GetResponseString(response, requestId);

            DMFUtilities.Trace.WriteInformation(
                    $"Deserializing Request Response Data. RequestId:{requestId} ObjectType:{typeof(T)}");

            var type = typeof(T);

            // We fail fast here before calling a serializer because it is super expensive.
            if (string.IsNullOrWhiteSpace(responseString))
            {
                // EmptyRestResponseObject marks calls where an empty body is expected, so no error
                // is logged for it. Every empty reply returns default(T).
                if (type != typeof(EmptyRestResponseObject)) // This object is only used when you expect no response from SharePoint (ex Response Header: Return=HeadersOnly)
                {
                    DMFUtilities.Trace.WriteError(
                    $"Deserializing Request GetResponseString returned a null or empty string. RequestId:{requestId} ObjectType:{typeof(T)}");
                }

                return default(T);
            }

            string @namespace = typeof(T).Namespace;
            if (@namespace is null) { @namespace = string.Empty; }

            // The content type is lower-cased and its spaces removed, so "application/json;
            // odata=verbose" still matches the check below.
            var contentType = response.ContentType.ToLowerInvariant().Replace(" ", "");

            // Verbose replies wrap the payload in a "d" property, so they are read through
            // RootObject<T>. This applies only to types whose namespace contains "Rest".
            if (@namespace.Contains("Rest") && contentType.Contains("odata=verbose"))
            {
                // The response will be odata=verbose
                var rootObject = JsonConvert.DeserializeObject<RootObject<T>>(responseString);

                return rootObject.d;
            }
            else
            {
                // The response will be odata=nometadata or odata=minimal
                return JsonConvert.DeserializeObject<T>(responseString);
            }
        }

        /// <summary>
        /// Returns the response stream as a string by using the <see cref="Encoding.UTF8"/> encoding schema.
        /// </summary>
        /// <param name="response">The web response to be converted into an XDocument format.</param>
        /// <param name="requestId">A unique identifier used for tracing.</param>
        /// <returns>A string value of the response stream.</returns>
        internal static string GetResponseString(HttpWebResponse response, Guid requestId)
        {
            DMFUtilities.Trace.WriteInformation($"Reading response stream. RequestId:{requestId}");

            using (var stream = GetResponseStream(response, requestId))
            {
                // The body is always decoded as UTF-8, whatever charset the server declares.
                using (var reader = new StreamReader(stream, Encoding.UTF8))
                    return reader.ReadToEnd();
            }
        }

        private static Stream GetResponseStream(HttpWebResponse response, Guid requestId)
        {
            if (response == null)
            {
                DMFUtilities.Trace.WriteError($"HttpWebResponse is null. Cannot get response stream. RequestId:{requestId}");
                // Callers receive null here. A StreamReader or XmlReader built on it will throw,
                // and the outer catch blocks log that.
                return null;
            }

            Stream responseStream = response.GetResponseStream();

            if (responseStream == null)
            {
                DMFUtilities.Trace.WriteError($"GetResponseStream did not return a Stream. Cannot get response string. RequestId:{requestId}");
                return null;
            }

            // Check to see if the stream needs to be streamed as a gzip stream.
            if (Convert.ToBoolean(response.Headers["Content-Encoding"]?.Contains("gzip")))
            {
                DMFUtilities.Trace.WriteInformation($"Retrieving Request Response Stream RequestId:{requestId} Encoding:\"gzip ResponseCode:\"{response.StatusCode}\"");

                // Streams are read by GZip before being serialized.
                return new GZipStream(responseStream, CompressionMode.Decompress);
            }
            else
            {
                DMFUtilities.Trace.WriteInformation($"Retrieving Request Response Stream RequestId:{requestId} Encoding:\"none ResponseCode:\"{response.StatusCode}\"");
            }

            return responseStream;
        }

        public static ContextInfo GetContextInfo(string webUrl, Guid requestId)
        {
            try
            {
                // A trailing slash is trimmed so the appended path does not become "//_api".
                // Cached digests are also keyed by this trimmed form.
                webUrl = webUrl.TrimEnd(new char[] { '/' });
                // The ContextInfo POST itself needs no digest, so an empty one is passed.
                // Exceptions are not silenced here, which lets GetDigest catch the failure and
                // fall back to an empty digest.
                return GetJsonPostRequestData<ContextInfo>(webUrl + @"/_api/ContextInfo", webUrl, "", "", false, false, requestId);
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError($"An Exception attempting to retrieve ContextInfo for Web {webUrl}. Exception Message:" + ex.Message);
                // This is rethrown so GetDigest can log with its own context and return an empty
                // digest.
                throw;
            }
        }

        /// <summary>
        /// Retrieves a X-RequestDigest value from the local cache or makes a request to HTTP 2 endpoint.
        /// </summary>
        /// <param name="webUrl">The URL of the root web.</param>
        /// <param name="requestId">The request ID.</param>
        /// <returns>A string value containing the X-RequestDigest requested.</returns>
        private static string GetDigest(string webUrl, Guid requestId)
        {
            // A X-RequestDigest must be obtained prior to making an POST.
            // These values can be obtained by making a POST request to _api/ContextInfo.
            // Also, a X-RequestDigest can be obtained from the webparts.aspx page.
            // https://technet.microsoft.com/en-us/library/jj163026.aspx#bk_TryIdRequest

            try
            {
                // The expiry check below uses only the Minutes component of the remaining time.
                // Any span under one full minute counts as expired and triggers a refresh.
                if (s_digestCache.Contains(new Uri(webUrl)))
                {
                    // At this point, we know we have a cached key under the requested url.
                    // The key contains a store and the store will tell is when our X - RequestDigest expires.
                    // We will check the expiry and if we have at least a few minutes of invalidation time left
                    // we can use the current X - RequestDigest, if we have any time left.
                    // This way we know that the current request will complete before our X - RequestDigest expires
                    // and we don't waste any time reloading the cache.
                    if (s_digestCache[new Uri(webUrl)].Expiry.Subtract(DateTime.UtcNow).Minutes > 0)
                    {
                        // Value has not expired
                        // There is an item in the cache, get the X-RequestDigest value from the cache and return it.
                        return s_digestCache[new Uri(webUrl)].DigestValue;
                    }
                }

                // No value was founded in the cache or the current value has expired...
                // Get a new context info object from the EnterpriseWebService and insert into the cache.
                DMFUtilities.Trace.WriteInformation(
                    $"Digest Cache value has expired or is not present. Retrieving new X-RequestDigest value for url \"{webUrl}\" RequestId:{requestId}");
                // This refetches the digest and overwrites any stale entry under the same Uri key.
                var contextInfo = GetContextInfo(webUrl, requestId);
                // The entry expires 10 seconds before the server's timeout, so a request sent just
                // before expiry still carries a valid digest. For example, a
                // FormDigestTimeoutSeconds of 1800 gives an entry that expires 1790 seconds from
                // now.
                s_digestCache[new Uri(webUrl)] = new FormDigestCacheEntry(
                    contextInfo.FormDigestValue,
                    DateTime.UtcNow.AddSeconds(contextInfo.FormDigestTimeoutSeconds - 10));
                DMFUtilities.Trace.WriteInformation(
                    $"X-RequestDigest value added to cache. RequestId:{requestId}");
                return contextInfo.FormDigestValue;
            }
            catch (Exception ex)
            {
                DMFUtilities.Trace.WriteError(
                    $"There was an Exception attempting to retrieve X-RequestDigest value for the url \"{webUrl}\" Exception Message:{ex.Message} RequestId:{requestId}");
                // On any failure the digest is an empty string rather than an exception, and the
                // calling POST goes ahead with that empty value.
                return string.Empty;
            }
        }

        private static string GetJsonAcceptRequestHeaders(string requestUrl, Guid requestId)
        {
            var acceptHeaderList = new List<string>();

            if (string.IsNullOrWhiteSpace(requestUrl))
            {
                DMFUtilities.Trace.WriteError(
                    $"requestUrl is a null or empty string. Cannot build Json Accept headers. RequestId:{requestId}");
                // A blank URL produces an empty Accept value instead of throwing.
                return string.Empty;
            }

            // Only the listed build types can receive "nometadata". Any other type gets only the
            // verbose and minimal entries.
            switch (DMFUtilities.ServerCollection.GetServerBuildType(requestUrl))
            {
                case RallaVik.DMF.ServiceTypes.ServerBuildType.SharePoint2013:
                    // $fields was used on 14,16 (2013, 2016) to speed up XTL.
                    if (requestUrl.IndexOf("fields", StringComparison.OrdinalIgnoreCase) < 0)
                    {
                        acceptHeaderList.Add("application/json;odata=nometadata");
                    }
                    break;
                case RallaVik.DMF.ServiceTypes.ServerBuildType.WSS:
                case RallaVik.DMF.ServiceTypes.ServerBuildType.SharePoint2016:
                    acceptHeaderList.Add("application/json;odata=nometadata");
                    break;
            }

            // The verbose media type is always present, so the header is never empty for a
            // non-blank URL.
            acceptHeaderList.Add("application/json;odata=verbose");

            // SharePoint 2013 returns an error if you start adding/requesting your own metadata. (NJDFREE/DMFREE-10028)
            // This issues hasn't presented itself on 16/this line should be fine for 201x and 365 like it was pre 2013 upgrades.
            acceptHeaderList.Add("application/json;odata.metadata=minimal;odata.streaming=true;IEEE754Compatible=false;charset=utf-8");

            // The media types are sent as one comma-separated Accept value.
            return string.Join(",", acceptHeaderList);
        }
        #endregion Private Methods
    }
}
