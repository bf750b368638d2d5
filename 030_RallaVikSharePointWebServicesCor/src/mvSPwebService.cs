/*
 * Base class for the typed service wrappers: it holds the server path, resolved through
 * ServicePool, and runs each web method on a pooled client of type T. On every call it builds the
 * client URL from that path and the subclass's relative service path. It then reuses the pooled
 * client or creates and registers a new one, makes sure the client is authenticated, and finally
 * executes the call and logs its result.
 */
using System;
using System.Web.Services.Protocols;

namespace RallaVik.SharePoint.WebServices.Core
{
    public abstract class mvSPwebService<T> where T : SoapHttpClientProtocol, IServiceClient, new()
    {

        public string path { get; protected set; }

        public bool PathIsWebPath { get; protected set; }

        protected T service { get; set; }

        /// <summary>
        /// Measured in milliseconds, the unit SoapHttpClientProtocol.Timeout uses. New clients take
        /// this value, and the setter also updates the current client.
        /// </summary>
        private int _timeout = 30000;

        protected string serviceRelPath { get; set; } = string.Empty;

        public mvSPwebService(string serverPath)
        {
            this.path = ServicePool.MapPath(serverPath);
        }

        public mvSPwebService(string serverPath, bool isWebPath) : this(serverPath)
        {
            PathIsWebPath = isWebPath;
        }

        public int Timeout
        {
            get => _timeout;

            set
            {
                _timeout = value;

                if (service != null)
                {
                    service.Timeout = value;
                }
            }
        }

        protected object invokeWebMethod(Func<object> func)
        {
            var fullUrl = UrlUtility.Combine(path, serviceRelPath);
            var service = ServicePool.GetService<T>(fullUrl);

            if (service == null)
            {
                Logging.writeInformation("invokeWebMethod - Instantiating Service object.");
                service = new T()
                {
                    Timeout = Timeout,
                    Url = fullUrl
                };
                ServiceAuthenticator.EnsureAuthenticated(path, service, PathIsWebPath);
                service.UserAgent = ServiceManager.DefaultUserAgent;
                // Remaps the path and rewrites the client Url before pooling, so the client is
                // stored under its final URL.
                MapServicePath(service);
                ServicePool.EnsureService(service);
            }
            else
            {
                ServiceAuthenticator.EnsureAuthenticated(path, service, PathIsWebPath);
            }

            // This assignment must come before Execute, because the wrapper lambdas read this
            // property and so call the client chosen here.
            this.service = service;

            return ServiceExecutor.Execute<object>(path, this.service, () => {
                var response = func.Invoke();
                Logging.writeWebServiceReturn(response);
                return response;
            }, PathIsWebPath);
        }

        private void MapServicePath(T service)
        {
            this.path = ServicePool.MapPath(path);
            service.Url = UrlUtility.Combine(path, serviceRelPath);
        }
    }
}
