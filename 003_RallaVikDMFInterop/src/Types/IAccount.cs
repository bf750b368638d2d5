using System;
using System.Security.Authentication;

namespace RallaVik.DMF.Interop.Types
{
    /// <summary>
    /// Contains information about a Microsoft.Identity.Client.Internal.IUser
    /// </summary>
    public interface IAccount
    {
        /// <summary>
        /// Gets the username of the user.
        /// </summary>
        String Username { get; }

        /// <summary>
        /// Gets the root authority for this user.
        /// </summary>
        String Environment { get; }
    }

    /// <summary>
    /// Contains information about a Microsoft.Identity.Client.Internal.IUser object
    /// </summary>
    internal interface IAccountId
    {
        /// <summary>
        /// This property is not used.
        /// </summary>
        string Identifier { get; }

        /// <summary>
        /// Object identifier is a  guid that represents the object id from the IDP
        /// </summary>
        string ObjectId { get; }

        /// <summary>
        /// Tenant id is the guid that represents the tenant id from the IDP
        /// </summary>
        string TenantId { get; }
    }
}
