/*
 * COM-visible, read-only view over an identity authentication result, exposed through
 * IAuthenticationResult. Each property reads the wrapped result on every access, and Account is
 * handed out as an interop Account proxy. CreateAuthorizationHeader returns the header string the
 * wrapped result already holds rather than building one.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Claims;

namespace RallaVik.DMF.Interop.Types
{
	[ClassInterface(ClassInterfaceType.None)]
	[ComDefaultInterface(typeof(IAuthenticationResult))]
	public class AuthenticationResult : ProxyObject, IAuthenticationResult
	{
		public AuthenticationResult() : base(null) { }

		protected ServiceTypes.Identity.AuthenticationResult Object => Unwrap<ServiceTypes.Identity.AuthenticationResult>();

		#region IAuthenticationResult Members

		public string AccessToken
		{
			get { return Object.AccessToken; }
		}

		public DateTimeOffset ExpiresOn
		{
			get { return Object.ExpiresOn; }
		}

		public DateTimeOffset ExtendedExpiresOn
		{
			get { return Object.ExtendedExpiresOn; }
		}

		public bool IsExtendedLifeTimeToken
		{
			get { return Object.IsExtendedLifeTimeToken; }
		}

		public string TokenType
		{
			get { return Object.TokenType; }
		}

		public string SpaAuthCode
		{
			get { return Object.SpaAuthCode; }
		}

		public string[] Scopes
		{
			// Copies the scopes into a new array on each read, giving COM callers a plain string
			// array.
			get { return Object.Scopes.ToArray(); }
		}

		public string TenantId
		{
			get { return Object.TenantId; }
		}

		public Account Account => WrapObject<Account>(Object.Account);

		public string IdToken
		{
			get { return Object.IdToken; }
		}

		public Guid CorrelationId
		{
			get { return Object.CorrelationId; }
		}

		public ClaimsPrincipal ClaimsPrincipal
		{
			get { return Object.ClaimsPrincipal; }
		}

		public string UniqueId
		{
			get { return Object.UniqueId; }
		}
		#endregion

		public string CreateAuthorizationHeader()
		{
			return Object.AuthorizationHeader;
		}
	}
}
