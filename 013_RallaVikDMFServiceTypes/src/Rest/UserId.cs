/*
 * User identifier: a name id and the issuer of that id.
 */
namespace RallaVik.DMF.ServiceTypes.Rest
{
    public class UserId
    {
        public string NameId { get; set; }
        public string NameIdIssuer { get; set; }
    }
}
