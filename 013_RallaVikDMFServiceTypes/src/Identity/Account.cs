/*
 * Copies an MSAL account into a plain type holding the username, environment and home account ID.
 */
using Microsoft.Identity.Client;

namespace RallaVik.DMF.ServiceTypes.Identity
{
    public class Account
    {
        public string Username { get; set; }

        public string Environment { get; set; }

        public AccountId HomeAccountId { get; set; }

        /// <summary>
        /// Throws NullReferenceException if msalAccount is null; a null HomeAccountId stays null
        /// rather than becoming an empty AccountId, and otherwise its three strings are copied one
        /// by one.
        /// </summary>
        public static Account FromMsalAccount(IAccount msalAccount)
        {
            return new Account
            {
                Username = msalAccount.Username,
                Environment = msalAccount.Environment,
                HomeAccountId = msalAccount.HomeAccountId == null ? null : new AccountId
                {
                    Identifier = msalAccount.HomeAccountId.Identifier,
                    ObjectId = msalAccount.HomeAccountId.ObjectId,
                    TenantId = msalAccount.HomeAccountId.TenantId
                }
            };
        }
    }
}
