/*
 * Plain holder for the three home-account identifier strings taken from an MSAL account.
 */
namespace RallaVik.DMF.ServiceTypes.Identity
{
    public class AccountId
    {
        public string Identifier { get; set; }

        public string ObjectId { get; set; }

        public string TenantId { get; set; }
    }
}
