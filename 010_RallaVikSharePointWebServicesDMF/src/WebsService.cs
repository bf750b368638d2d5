using RallaVik.SharePoint.WebServices.Core;
using System.Diagnostics.CodeAnalysis;
using System.Threading;

namespace RallaVik.SharePoint.WebServices.DMF
{
	// Provides information about webs.
	public class WebsService : RallaVik.SharePoint.WebServices.Core.WebsService
	{
		// Initializes a new instance of the WebsService class.
		//
		// Parameters:
		//   servicePath:
		//     The full path of the web service, including /_vti_bin and the name of the web
		//     service.
		[SuppressMessage("Microsoft.Usage", "CA1801:ExternalReviewRequired", MessageId = "servicePath", Justification = "This signature is needed, but not used.")]
		public WebsService(string servicePath) : base(servicePath)
		{
		}

		// Summary:
		//     Initializes a new instance of the WebsService class.
		//
		// Parameters:
		//   servicePath:
		//     The full path of the web service, including /_vti_bin and the name of the web
		//     service.
		//
		//   timeout:
		//     The maximum time interval for the service.
		[SuppressMessage("Microsoft.Usage", "CA1801:ExternalReviewRequired", MessageId = "servicePath", Justification = "This signature is needed, but not used.")]
		public WebsService(string servicePath, int timeout) : base(servicePath) => base.Timeout = timeout;
	}
}
