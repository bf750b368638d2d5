using System;
using System.Threading;
using System.Threading.Tasks;

namespace RallaVik.DMF.CommandExtensions.Helpers
{
    /// <summary>
    /// Runs async work to completion from synchronous code on the thread pool, so a UI thread's
    /// synchronisation context cannot deadlock on it.
    /// </summary>
    internal static class AsyncHelper
    {
        private static readonly TaskFactory s_taskFactory = new TaskFactory(CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.Default);

        public static void RunSync(Func<Task> func)
        {
            s_taskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult();
        }

        public static TResult RunSync<TResult>(Func<Task<TResult>> func)
        {
            return s_taskFactory.StartNew(func).Unwrap().GetAwaiter().GetResult();
        }
    }
}
