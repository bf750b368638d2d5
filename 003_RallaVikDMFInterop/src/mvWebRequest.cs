/*
 * Public wrapper over the core mvWebRequest; each member forwards to the inner request obtained
 * through Unwrap. The static constructor makes sure credential providers are set up before the
 * first instance is created.
 */
using RallaVik.DMF.Interop.Internal;
using System.Collections.Generic;
using System.IO;
using System.Net;

namespace RallaVik.DMF.Interop
{
    public sealed class mvWebRequest : ProxyObject
    {
        static mvWebRequest()
        {
            CredentialProviderUtility.EnsureProviders();
        }

        /// <summary>
        /// Leaves the inner request null, so the forwarding members need an instance built with the
        /// two-argument constructor.
        /// </summary>
        public mvWebRequest() : base(null)
        {
        }

        public mvWebRequest(string requestUriString, string webPath) : base(SharePoint.WebServices.Core.mvWebRequest.Create(requestUriString, webPath))
        {
        }

        /// <summary>
        /// Hides the base Object with a typed view; each access casts the stored object, so an
        /// inner object of another type throws InvalidCastException.
        /// </summary>
        internal SharePoint.WebServices.Core.mvWebRequest Object =>
            Unwrap<SharePoint.WebServices.Core.mvWebRequest>();

        public Stream GetRequestStream()
        {
            return Object.GetRequestStream();
        }

        public WebResponse GetResponse()
        {
            return Object.GetResponse();
        }

        public void Recreate()
        {
            Object.Recreate();
        }

        public string Accept
        {
            get => Object.Accept;
            set => Object.Accept = value;
        }

        public string Body
        {
            get => Object.Body;
            set => Object.Body = value;
        }

        public long ContentLength
        {
            get => Object.ContentLength;
            set => Object.ContentLength = value;
        }

        public string ContentType
        {
            get => Object.ContentType;
            set => Object.ContentType = value;
        }

        public Dictionary<string, string> Headers => Object.Headers;

        public string Method
        {
            get => Object.Method;
            set => Object.Method = value;
        }
    }
}
