/*
 * Describes one recurring job: the assembly file and type to load, and the cron schedule it runs
 * on.
 */
using System.Runtime.Serialization;

namespace RallaVik.DMF.ServiceTypes
{
    [DataContract]
    public class RecurringJobInfo
    {
        [DataMember]
        public string AssemblyLocation { get; set; }

        [DataMember]
        public string TypeFullName { get; set; }

        [DataMember]
        public string CronScheduleExpression { get; set; }
    }
}
