using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF.EDLS;
using System.Diagnostics.CodeAnalysis;

namespace RallaVik.SharePoint.WebServices.DMF
{
	// Defines the API for the edlsservice.
	public class EdlsService : mvSPwebService<EDLS.EdlsService>
	{
		// Initializes a new instance of the RallaVik.SharePoint.WebServices.DMF.EdlsService class.
		// Parameters:
		//   serverPath:
		//     The full path to the server hosting the webservice.
		public EdlsService(string serverPath) : base(serverPath)
		{
			// This service lives under /_layouts, while UDNService lives under /_vti_bin.
			base.serviceRelPath = "/_layouts/rallavik.edls.service.asmx";
		}

		// Invokes the GetStatus EDLS.EdlsService method and gets an EDLS.ServerStatusInfo object.
		//
		// Returns:
		//     An EDLS.ServerStatusInfo object.
		[SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1", Justification = "False positive, is guarded.")]
		public ServerStatusInfo GetStatus() => (ServerStatusInfo)base.invokeWebMethod(() => { return Service.GetStatus(); });

		// Invokes the GetFileOrFolderPermissions EDLS.EdlsService method and gets an EDLS.PrincipalPermissionCollection
		// object.
		//
		// Returns:
		//     An EDLS.PrincipalPermissionCollection object.
		[SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1", Justification = "False positive, is guarded.")]
		public PrincipalPermissionCollection GetFileOrFolderPermissions(string url) => (PrincipalPermissionCollection)base.invokeWebMethod(() => { return Service.GetFileOrFolderPermissions(url); });

		/// <summary>
		/// The lambda returns null only because invokeWebMethod takes a delegate that returns a
		/// value; void calls discard that result.
		/// </summary>
		public void SetFilePermissions(PrincipalPermissionCollection permissions) => base.invokeWebMethod(() => { Service.SetFilePermissions(permissions); return null; });

		public void SetFilePermissionsInheritance(string url, bool inherit) => base.invokeWebMethod(() => { Service.SetFilePermissionsInheritance(url, inherit); return null; });

		public void SetFolderPermissions(PrincipalPermissionCollection permissions) => base.invokeWebMethod(() => { Service.SetFolderPermissions(permissions); return null; });

		public void SetFolderPermissionsInheritance(string url, bool inherit) => base.invokeWebMethod(() => { Service.SetFolderPermissionsInheritance(url, inherit); return null; });

		/// <summary>
		/// Typed view of the base proxy, so each call reaches the EDLS methods without a cast.
		/// </summary>
		private EDLS.EdlsService Service => base.service;
	}
}
