/*
 * Mirrors an MSAL authentication result as a plain type with settable properties. Its static
 * factory copies the token, expiry times, scopes, tenant and identity fields across, converts the
 * account through Account.FromMsalAccount, and builds the authorization header string once at that
 * moment.
 */
using Microsoft.Identity.Client;
using System;
using System.Collections.Generic;
using System.Security.Claims;

namespace RallaVik.DMF.ServiceTypes.Identity
{
    public class AuthenticationResult
    {
        public string AccessToken { get; set; }

        public bool IsExtendedLifeTimeToken { get; set; }

        public string UniqueId { get; set; }

        public DateTimeOffset ExpiresOn { get; set; }
        public DateTimeOffset ExtendedExpiresOn { get; set; }
        public string TenantId { get; set; }
        public Account Account { get; set; }
        public string IdToken { get; set; }
        public IEnumerable<string> Scopes { get; set; }
        public Guid CorrelationId { get; set; }
        public string TokenType { get; set; }
        public string SpaAuthCode { get; set; }
        public ClaimsPrincipal ClaimsPrincipal { get; set; }
        /// <summary>
        /// Set once by the factory from CreateAuthorizationHeader, so later changes to AccessToken
        /// or TokenType don't change it.
        /// </summary>
        public string AuthorizationHeader { get; set; }

        /// <summary>
        /// The fully qualified parameter type tells MSAL's AuthenticationResult apart from this
        /// class of the same name. A null argument throws NullReferenceException on the first
        /// property read.
        /// </summary>
        public static AuthenticationResult FromMsalAuthenticationResult(Microsoft.Identity.Client.AuthenticationResult msalAuthenticationResult)
        {
            // Account is converted only when MSAL supplies one, so the result's Account stays null
            // otherwise instead of throwing inside FromMsalAccount.
            return new AuthenticationResult
            {
                AccessToken = msalAuthenticationResult.AccessToken,
                IsExtendedLifeTimeToken = msalAuthenticationResult.IsExtendedLifeTimeToken,
                ExpiresOn = msalAuthenticationResult.ExpiresOn,
                ExtendedExpiresOn = msalAuthenticationResult.ExtendedExpiresOn,
                IdToken = msalAuthenticationResult.IdToken,
                Scopes = msalAuthenticationResult.Scopes,
                CorrelationId = msalAuthenticationResult.CorrelationId,
                SpaAuthCode = msalAuthenticationResult.SpaAuthCode,
                ClaimsPrincipal = msalAuthenticationResult.ClaimsPrincipal,
                TokenType = msalAuthenticationResult.TokenType,
                UniqueId = msalAuthenticationResult.UniqueId,
                TenantId = msalAuthenticationResult.TenantId,
                Account = msalAuthenticationResult.Account == null ? null : Account.FromMsalAccount(msalAuthenticationResult.Account),
                AuthorizationHeader = msalAuthenticationResult.CreateAuthorizationHeader()
            };
        }
    }
}
