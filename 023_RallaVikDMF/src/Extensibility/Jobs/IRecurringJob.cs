using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility.Jobs
{
    /// <summary>
    /// Defines a recurring job for DMF to be run.
    /// </summary>
    [ComVisible(true)]
    [Guid("ECF8C64C-603E-4B70-9FA4-C38B323A4A4E")]
    public interface IRecurringJob
    {
        /// <summary>
        /// A CRON expression which controls the schedule of this job. See http://en.wikipedia.org/wiki/Cron for more details.
        /// </summary>
        string CronScheduleExpression { get; }

        /// <summary>
        /// Executes the job.
        /// </summary>
        void Execute();
    }
}
