/*
 * Wraps the generated UdnService SOAP proxy for one server. Each call goes through the base
 * class's invokeWebMethod as a delegate that returns object. The typed methods cast that result
 * back to XmlElement or string, and the void calls return null.
 */
using RallaVik.SharePoint.WebServices.Core;
using RallaVik.SharePoint.WebServices.DMF.UDN;
using System.Diagnostics.CodeAnalysis;
using System.Xml;

namespace RallaVik.SharePoint.WebServices.DMF
{
	public class UDNService : mvSPwebService<UDN.UdnService>
	{
		/// <summary>
		/// Fixes the service's relative path, which is used together with the server given in
		/// serverPath.
		/// </summary>
		public UDNService(string serverPath) : base(serverPath) => base.serviceRelPath = "/_vti_bin/rallavik.udn.service.asmx";

		[SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1", Justification = "This is a false positive. It's guarded.")]
		public XmlElement GetInfo(string url) => (XmlElement)base.invokeWebMethod(() => { return Service.GetInfo(url); });


		[SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1", Justification = "This is a false positive. It's guarded.")]
		public string GetVersion() => (string)base.invokeWebMethod(() => { return Service.GetVersion(); });

		[System.Obsolete]
		public void UpdateLocationForId(string id, string oldserverrealtiveurl, string newserverrelativeurl) => base.invokeWebMethod(() => { Service.UpdateLocationForId(id, oldserverrealtiveurl, newserverrelativeurl); return null; });

		/// <summary>
		/// The lambda returns null only to fit the object-returning delegate, since this service
		/// call produces no result.
		/// </summary>
		public void EnsureLocationForDocumentId(string documentId, string oldFileUrl, string newFileUrl) => base.invokeWebMethod(() =>
		{
			Service.EnsureLocationForDocumentId(documentId, oldFileUrl, newFileUrl);
			return null;
		});

		/// <summary>
		/// Exposes the base class's proxy instance under a typed name, so every wrapper method
		/// calls that same instance.
		/// </summary>
		private UDN.UdnService Service => base.service;
	}
}
