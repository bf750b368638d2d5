using RallaVik.SharePoint.WebServices.Core;
using System.Diagnostics.CodeAnalysis;
using System.Threading;

namespace RallaVik.SharePoint.WebServices.DMF
{
	// Represents the service calls that allow you to work with users and groups in a site collection.
	public class UserGroupService : RallaVik.SharePoint.WebServices.Core.UserGroupService
	{
		// Initializes a new instance of the UserGroupService class.
		//
		// Parameters:
		//   servicePath:
		//     The full path of the web service, including /_vti_bin and the name of the web
		//     service.
		[SuppressMessage("Microsoft.Usage", "CA1801:ExternalReviewRequired", MessageId = "servicePath", Justification = "This signature is needed, but not used.")]
		public UserGroupService(string servicePath) : base(servicePath)
		{
		}

		// Summary:
		//     Initializes a new instance of the UserGroupService class.
		//
		// Parameters:
		//   servicePath:
		//     The full path of the web service, including /_vti_bin and the name of the web
		//     service.
		//
		//   isWebPath:
		//     true if the service path is a web relative URI; false if the service path is a
		//     fully qualified path and is not relative to a particular web.
		[SuppressMessage("Microsoft.Usage", "CA1801:ExternalReviewRequired", MessageId = "servicePath", Justification = "This signature is needed, but not used.")]
		public UserGroupService(string servicePath, bool isWebPath) : base(servicePath, isWebPath)
		{
		}

		// Initializes a new instance of the UserGroupService class.
		//
		// Parameters:
		//   servicePath:
		//     The full path of the web service, including /_vti_bin and the name of the web
		//     service.
		//
		//   timeout:
		//     The maximum time interval for the service.
		[SuppressMessage("Microsoft.Usage", "CA1801:ExternalReviewRequired", MessageId = "servicePath", Justification = "This signature is needed, but not used.")]
		public UserGroupService(string servicePath, int timeout) : base(servicePath) => base.Timeout = timeout;
	}
}
