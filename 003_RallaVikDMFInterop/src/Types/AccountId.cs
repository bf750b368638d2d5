/*
 * COM-visible, read-only view over an identity account id; with ClassInterfaceType.None and
 * IAccountId as default interface, COM clients reach its three string properties only through
 * IAccountId.
 */
using System.Runtime.InteropServices;
using System.Security.Principal;

namespace RallaVik.DMF.Interop.Types
{
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IAccountId))]
	public class AccountId : ProxyObject, IAccountId
	{
		public AccountId() : base(null) { }

		protected ServiceTypes.Identity.AccountId Object => Unwrap<ServiceTypes.Identity.AccountId>();

		#region IAccountId Members

		public string Identifier
		{
			get { return Object.Identifier; }
		}

		public string ObjectId
		{
			get { return Object.ObjectId; }
		}

		public string TenantId
		{
			get { return Object.TenantId; }
		}

		#endregion
	}
}
