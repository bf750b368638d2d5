/*
 * Subclasses the core VersionsService with matching constructors. The timeout overload passes only
 * the path to the base and then sets Timeout, so it cannot also take isWebPath.
 */
using RallaVik.SharePoint.WebServices.Core;
using System.Diagnostics.CodeAnalysis;
using System.Threading;

namespace RallaVik.SharePoint.WebServices.DMF
{
	public class VersionsService : RallaVik.SharePoint.WebServices.Core.VersionsService
	{
		public VersionsService(string servicePath) : base(servicePath)
		{
		}

		public VersionsService(string servicePath, bool isWebPath) : base(servicePath, isWebPath)
		{
		}

		public VersionsService(string servicePath, int timeout) : base(servicePath) => base.Timeout = timeout;
	}
}
