// Stand-in for Microsoft.SharePoint.Client.ClientRuntimeContext (SharePoint CSOM, not served here).
// There is no SharePoint server here: ExecuteQuery posts the pending request to the site's ProcessQuery endpoint,
// raising ExecutingWebRequest first, and throws as CSOM does when nothing (or no CSOM endpoint) answers.
using System;
using System.Net;
using System.Threading.Tasks;

namespace Microsoft.SharePoint.Client
{
    public class ClientRuntimeContext : IDisposable
    {
        public ClientRuntimeContext(string webFullUrl)
        {
            if (webFullUrl == null)
            {
                throw new ArgumentNullException(nameof(webFullUrl));
            }
            Url = webFullUrl;
        }

        public string Url { get; }

        public ICredentials Credentials { get; set; }

        public bool FormDigestHandlingEnabled { get; set; } = true;

        public int RequestTimeout { get; set; } = 180000;

        public event EventHandler<WebRequestEventArgs> ExecutingWebRequest;

        public virtual void ExecuteQuery()
        {
            string response = ExecuteRequest("_vti_bin/client.svc/ProcessQuery", "text/xml", "<Request xmlns=\"http://schemas.microsoft.com/sharepoint/clientquery/2009\"><Actions /></Request>", "[");
            System.Text.RegularExpressions.Match version = System.Text.RegularExpressions.Regex.Match(response, "\"LibraryVersion\"\\s*:\\s*\"([0-9.]+)\"");
            _serverVersion = version.Success ? new Version(version.Groups[1].Value) : _serverVersion;
        }

        private Version _serverVersion;

        internal void ReadServerVersion(string version) => _serverVersion = Version.TryParse(version ?? string.Empty, out Version read) ? read : _serverVersion;

        /// <summary>The server's version, known after a query (the in-memory farm's at once).</summary>
        public Version ServerVersion => ServerLibraryVersion ?? _serverVersion;

        /// <summary>The server's CSOM version, known once the server was read; the in-memory farm reports its own.</summary>
        public Version ServerLibraryVersion => InMemoryFarm.Holds(Url) ? InMemoryFarm.ServerLibraryVersion : _serverVersion;

        /// <summary>Marks the object as loaded; the in-memory model's objects always hold their values.</summary>
        public void Load<T>(T clientObject, params System.Linq.Expressions.Expression<Func<T, object>>[] retrievals) where T : ClientObject
        {
            clientObject.Loaded(retrievals);
        }

        public System.Collections.Generic.IEnumerable<T> LoadQuery<T>(System.Linq.IQueryable<T> clientObjects) where T : ClientObject
        {
            return System.Linq.Enumerable.ToList(clientObjects);
        }

        public T CastTo<T>(ClientObject obj) where T : ClientObject
        {
            return (T)obj;
        }

        public virtual Task ExecuteQueryAsync()
        {
            return Task.Run(() => ExecuteQuery());
        }

        /// <summary>Sends one request to the site (raising ExecutingWebRequest) and returns the answer;
        /// an answer not starting with <paramref name="expectedStart"/> is not a CSOM endpoint.</summary>
        protected string ExecuteRequest(string relativeUrl, string contentType, string body, string expectedStart, string soapAction = null)
        {
            WebRequestExecutor executor = new WebRequestExecutor(Url.TrimEnd('/') + "/" + relativeUrl);
            executor.RequestContentType = contentType;
            executor.WebRequest.Timeout = RequestTimeout;
            executor.WebRequest.Credentials = Credentials;
            if (soapAction != null)
            {
                executor.WebRequest.Headers["SOAPAction"] = soapAction;
            }
            ExecutingWebRequest?.Invoke(this, new WebRequestEventArgs(executor));
            executor.Execute(body);
            string response = executor.ReadResponse();
            if (response == null || !response.TrimStart().StartsWith(expectedStart, StringComparison.Ordinal))
            {
                throw new ClientRequestException("Cannot contact site at the specified URL " + Url + ".");
            }
            return response;
        }

        public virtual void Dispose()
        {
        }
    }
}
