/*
 * Link-expiration capability that adds a default expiration period in days.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class Linkexpiration : LinkAbility
    {
        public int defaultExpirationInDays { get; set; }
    }
}
