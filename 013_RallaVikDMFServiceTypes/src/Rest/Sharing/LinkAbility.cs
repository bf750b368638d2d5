/*
 * Whether a sharing capability is enabled, plus a numeric disabled-reason code.
 */
namespace RallaVik.DMF.ServiceTypes.Rest.Sharing
{
    public class  LinkAbility : RestObject
    {
        public int disabledReason { get; set; }

        public bool enabled { get; set; }

    }
}
