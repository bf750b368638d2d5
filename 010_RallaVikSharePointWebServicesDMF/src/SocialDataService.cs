/*
 * Thin subclass of the core SocialDataService. The two-argument constructor sets Timeout only
 * after the base constructor has run with the path.
 */
using RallaVik.SharePoint.WebServices.Core;
using System.Threading;

namespace RallaVik.SharePoint.WebServices.DMF
{
	public class SocialDataService : RallaVik.SharePoint.WebServices.Core.SocialDataService
	{
		public SocialDataService(string servicePath) : base(servicePath)
		{
		}

		public SocialDataService(string servicePath, int timeout) : base(servicePath) => base.Timeout = timeout;
	}
}
