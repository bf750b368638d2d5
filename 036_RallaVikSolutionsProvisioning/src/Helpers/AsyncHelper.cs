using System;
using System.Threading;
using System.Threading.Tasks;

namespace RallaVik.Solutions.Provisioning.Helpers
{
    /// <summary>
    /// Runs an async call to completion on the calling thread without deadlocking on its
    /// synchronization context (the task starts on the thread pool).
    /// </summary>
    internal static class AsyncHelper
    {
        private static readonly TaskFactory s_factory = new TaskFactory(CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, TaskScheduler.Default);

        internal static T RunSync<T>(Func<Task<T>> func) => s_factory.StartNew(func).Unwrap().GetAwaiter().GetResult();

        internal static void RunSync(Func<Task> func) => s_factory.StartNew(func).Unwrap().GetAwaiter().GetResult();
    }
}
