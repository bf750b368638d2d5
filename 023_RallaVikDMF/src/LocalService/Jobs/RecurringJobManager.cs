using System;
using Hangfire;
using RallaVik.DMF.Extensibility.Jobs;

namespace RallaVik.DMF.LocalService.Jobs
{
    /// <summary>
    /// Schedules IRecurringJob plug-ins with Hangfire. The job id is the job's type name, so adding a job again
    /// updates its schedule; Hangfire runs each occurrence on a new instance of the type.
    /// </summary>
    public static class RecurringJobManager
    {
        public static string AddOrUpdate(IRecurringJob job, string cronExpression = null)
        {
            var type = job.GetType();
            var jobId = type.FullName;
            var cron = string.IsNullOrWhiteSpace(cronExpression) ? job.CronScheduleExpression : cronExpression;

            new Hangfire.RecurringJobManager().AddOrUpdate(jobId, new Hangfire.Common.Job(type, type.GetMethod(nameof(IRecurringJob.Execute))), cron, new RecurringJobOptions { TimeZone = TimeZoneInfo.Local });
            DMFUtilities.Trace.WriteInformation($"Recurring job {jobId} scheduled: {cron}");
            return jobId;
        }

        public static void RemoveIfExists(string jobId)
        {
            RecurringJob.RemoveIfExists(jobId);
            DMFUtilities.Trace.WriteInformation($"Recurring job {jobId} removed");
        }
    }
}
