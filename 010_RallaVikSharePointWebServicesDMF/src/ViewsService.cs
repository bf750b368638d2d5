using RallaVik.SharePoint.WebServices.Core;
using System.Diagnostics.CodeAnalysis;
using System.Threading;

namespace RallaVik.SharePoint.WebServices.DMF
{
	// Represents the service calls that allow you to work with list views.
	public class ViewsService : RallaVik.SharePoint.WebServices.Core.ViewsService
	{
		// Summary:
		//     Initializes a new instance of the ViewsService class.
		//
		// Parameters:
		//   servicePath:
		//     The full path of the web service, including /_vti_bin and the name of the web
		//     service.
		[SuppressMessage("Microsoft.Usage", "CA1801:ExternalReviewRequired", MessageId = "servicePath", Justification = "This signature is needed, but not used.")]
		public ViewsService(string servicePath) : base(servicePath)
		{
		}

		// Summary:
		//     Initializes a new instance of the ViewsService class.
		//
		// Parameters:
		//   servicePath:
		//     The full path of the web service, including /_vti_bin and the name of the web
		//     service.
		//
		//   timeout:
		//     The maximum time interval for the service.
		[SuppressMessage("Microsoft.Usage", "CA1801:ExternalReviewRequired", MessageId = "servicePath", Justification = "This signature is needed, but not used.")]
		public ViewsService(string servicePath, int timeout) : base(servicePath) => base.Timeout = timeout;
	}
}
