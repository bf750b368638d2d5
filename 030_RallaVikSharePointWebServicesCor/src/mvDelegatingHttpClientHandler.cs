/*
 * HttpClient handler that sends every request through ServiceExecutor.ExecuteAsync and
 * ServiceAuthenticator, acting itself as the IServiceClient whose credentials, cookies and bearer
 * header they maintain. Inside a lock, each send authenticates, builds an inner
 * mvHttpClientHandler from the current Credentials and CookieContainer, and marks the operation
 * started; the network call runs outside the lock. The override skips the base SendAsync and calls
 * the inner handler through mvHttpClientHandler's internal SendAsync.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace RallaVik.SharePoint.WebServices.Core
{
    internal class mvDelegatingHttpClientHandler : DelegatingHandler, IServiceClient
    {
        public Uri Url { get; private set; }
        public ICredentials Credentials { get; set; }
        public CookieContainer CookieContainer { get; set; }
        public string AuthorizationHeader { get; set; }

        private readonly string _webPath;
        private volatile bool _operationStarted;
        private volatile bool _disposed;
        private readonly object _sendLock = new object();

        internal mvDelegatingHttpClientHandler(string webPath = null)
        {
            _webPath = webPath;
        }

        protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // Set before ServiceExecutor receives this client and again under the lock, since
            // another send on the same instance may have changed it in between.
            Url = request.RequestUri;

            bool pathIsWebPath = _webPath != null;
            // With a web path given at construction, that path drives authentication for every
            // request; otherwise each request's full URI does.
            string path = pathIsWebPath ? _webPath : request.RequestUri.ToString();

            return ServiceExecutor.ExecuteAsync(path, this, 
                () =>
                {
                    mvHttpClientHandler handler;
                    lock (_sendLock)
                    {
                        Url = request.RequestUri;
                        ServiceAuthenticator.EnsureAuthenticated(path, this, pathIsWebPath);

                        // HttpClientHandler properties cannot be changed after its first request, so a
                        // fresh handler is built on every send after the first. A previous handler may
                        // still serve another request, so it is left to the garbage collector.
                        if (InnerHandler == null || _operationStarted)
                        {
                            InnerHandler = CreateHandler();
                            // Because a handler is built on every send, this runs each time
                            // AuthorizationHeader is set, replacing any Authorization header
                            // already on the request instead of adding a second one.
                            if (!string.IsNullOrWhiteSpace(AuthorizationHeader))
                            {
                                if (request.Headers.Contains("Authorization"))
                                {
                                    request.Headers.Remove("Authorization");
                                }
                                request.Headers.TryAddWithoutValidation("Authorization", AuthorizationHeader);
                            }
                        }

                        // Throws ObjectDisposedException after Dispose, so a disposed instance
                        // never passes a request to the inner handler.
                        SetOperationStarted();
                        // Captured inside the lock, so a concurrent send that replaces
                        // InnerHandler cannot change which handler this request uses.
                        handler = (mvHttpClientHandler)InnerHandler;
                    }
                    return handler.SendAsync(request, cancellationToken);
                }, pathIsWebPath);
        }

        private mvHttpClientHandler CreateHandler()
        {
            var clientHandler = new mvHttpClientHandler();
            if (Credentials != null)
            {
                clientHandler.Credentials = Credentials;
            }
            if (CookieContainer != null)
            {
                clientHandler.CookieContainer = CookieContainer;
            }
            clientHandler.AllowAutoRedirect = false;

            return clientHandler;
        }

        private void SetOperationStarted()
        {
            ThrowIfDisposed();

            if (InnerHandler == null)
            {
                throw new InvalidOperationException();
            }
            if (!_operationStarted)
            {
                _operationStarted = true;
            }
        }

        private void ThrowIfDisposed()
        {
            if (_disposed)
            {
                throw new ObjectDisposedException(GetType().FullName);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && !_disposed)
            {
                // Records disposal so later sends throw; base.Dispose then disposes the current
                // inner handler.
                _disposed = true;
            }

            base.Dispose(disposing);
        }
    }
}
