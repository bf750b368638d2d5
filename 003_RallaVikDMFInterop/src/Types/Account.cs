/*
 * COM-visible, read-only view over an identity account. Each property reads through the wrapped
 * object, and HomeAccountId is handed out wrapped as an interop AccountId, so COM callers only
 * deal with IAccount and IAccountId.
 */
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Interop.Types
{
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IAccount))]
	public class Account : ProxyObject, IAccount
	{
		public Account() : base(null) { }

		protected ServiceTypes.Identity.Account Object => Unwrap<ServiceTypes.Identity.Account>();

		#region IAccount Members

		public string Username
		{
			get { return Object.Username; }
		}

		public string Environment
		{
			get { return Object.Environment; }
		}

		public AccountId HomeAccountId
		{
			get { return WrapObject<AccountId>(Object.HomeAccountId); }
		}

		#endregion
	}
}
