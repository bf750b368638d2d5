using System;

using RallaVik.DMF.Interop.Internal;
using RallaVik.SharePoint.WebServices;

namespace RallaVik.DMF.Interop
{
    /// <summary>
    /// Base class for SharePoint web service wrappers.
    /// Provides general properties such as the service object, its relative URL and 
    /// timeout. It uses generics to type the actual proxy objects. This is 
    /// so we can use it as a base class for SharePoint web services, including both
    /// .asmx and .svc driven services.
    /// </summary>
    /// <typeparam name="T">SharePoint web service class.</typeparam>
    public abstract class WebServiceBase<T> : ProxyObject where T : mvSoapHttpClientProtocol, new()
    {
        /// <summary>
        /// Runs once per closed generic type, before the first instance, so the credential
        /// providers are in place before any proxy is created.
        /// </summary>
        static WebServiceBase()
        {
            CredentialProviderUtility.EnsureProviders();
        }

        /// <summary>
        /// Creates a new instance of the RallaVik.DMF.Interop.WebServiceBase class.
        /// </summary>
        /// <param name="serverPath">The HTTP path (including host name) of the respective 
        /// SharePoint web service.</param>
        public WebServiceBase(string serverPath) : base(new miveRenWebServiceProxy<T>(serverPath))
        {
        }

        /// <summary>
        /// Gets the internal object.
        /// </summary>
        /// <value>The internal object.</value>
        internal miveRenWebServiceProxy<T> Object { get { return Unwrap<miveRenWebServiceProxy<T>>(); } }

        /// <summary>
        /// Invokes a SharePoint web method with error handling.
        /// </summary>
        /// <param name="d">The web method to use.</param>
        /// <returns>A SharePoint web object, for example statuses.Status.</returns>
        protected object InvokeWebMethod(Func<object> d)
        {
            // Web calls go through the proxy so that they share its error handling, and the result
            // is returned as the proxy returns it.
            return Object.InvokeWebMethod(d);
        }

        /// <summary>
        /// Gets or sets the internal service object used to communicate 
        /// with the SharePoint web service.
        /// </summary>
        protected T Service
        {
            get { return Object.Service; }
            set { Object.Service = value; }
        }

        /// <summary>
        /// Gets or sets the service's relative path.
        /// </summary>
        protected string ServiceRelativePath
        {
            get { return Object.ServiceRelativePath; }
            set { Object.ServiceRelativePath = value; }
        }

        /// <summary>
        /// Gets or sets the service's timeout.
        /// </summary>
        protected int Timeout
        {
            get { return Object.Timeout; }
            set { Object.Timeout = value; }
        }
    }
}
