using System;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// Bearer token information provided by an <see cref="IAuthenticationProvider" />
    /// </summary>
    public interface IAuthenticationResult
    {
        /// <summary>
        /// Gets the access token.
        /// </summary>
        String AccessToken { get; }

        /// <summary>
        /// Gets the expiration date.
        /// </summary>
        DateTimeOffset ExpiresOn { get; }

        /// <summary>
        /// Gets the id token.
        /// </summary>
        String IdToken { get; }

        /// <summary>
        /// Gets the tenant id.
        /// </summary>
        String TenantId { get; }

        /// <summary>
        /// Gets the account information for the <see cref="IAuthenticationResult" />.
        /// </summary>
        Account Account { get; }

        /// <summary>
        /// Create an Authorization header for a <see cref="SP.IRestSharePointService" /> operation.
        /// </summary>
        /// <returns></returns>
        String CreateAuthorizationHeader();
    }
}
