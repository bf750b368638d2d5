using System;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.WPFExtensions.Utilities
{
    /// <summary>
    /// Runs code on the application's UI thread: at once when already there (or when there is no
    /// WPF application), else through its dispatcher.
    /// </summary>
    public static class DispatcherUtility
    {
        private static Dispatcher Dispatcher => Application.Current?.Dispatcher;

        public static void Invoke(Action action)
        {
            var dispatcher = Dispatcher;
            if (dispatcher == null || dispatcher.CheckAccess()) action();
            else dispatcher.Invoke(action);
        }

        public static T Invoke<T>(Func<T> func)
        {
            var dispatcher = Dispatcher;
            return dispatcher == null || dispatcher.CheckAccess() ? func() : dispatcher.Invoke(func);
        }

        /// <summary>Queues the action on the UI thread and returns at once.</summary>
        /// <summary>Queues the action; the task ends when it has run.</summary>
        public static Task BeginInvoke(Action action)
        {
            var dispatcher = Dispatcher;
            return dispatcher == null ? Task.Run(action) : dispatcher.InvokeAsync(action).Task;
        }
    }

    /// <summary>Waits for asynchronous work from synchronous code, on a pool thread so a UI thread cannot deadlock.</summary>
    public static class AsyncUtility
    {
        public static T RunSync<T>(Func<Task<T>> func) => Task.Run(func).GetAwaiter().GetResult();

        public static void RunSync(Func<Task> func) => Task.Run(func).GetAwaiter().GetResult();
    }

    /// <summary>Hands the outcome of tasks to remote (COM) completion sources.</summary>
    public static class TaskUtility
    {
        /// <summary>Call only for a finished task. A null tcs does nothing.</summary>
        public static void RemoteTaskContinuation<T>(Task<T> task, IRemoteTaskCompletionSource tcs) =>
            Continue(task, tcs, () => task.Result);

        public static void RemoteTaskContinuation(Task task, IRemoteTaskCompletionSource tcs) => Continue(task, tcs, () => null);

        private static void Continue(Task task, IRemoteTaskCompletionSource tcs, Func<object> result)
        {
            if (tcs == null) return;
            if (task.IsFaulted) tcs.SetException(task.Exception.InnerExceptions.ToArray());
            else if (task.IsCanceled) tcs.SetCanceled();
            else tcs.SetResult(result());
        }

        /// <summary>Waits for the work from synchronous code (AsyncUtility.RunSync).</summary>
        public static void RunSync(Func<Task> work) => AsyncUtility.RunSync(work);

        /// <summary>Runs the work and reports its end to tcs (if any); the returned task ends with it.</summary>
        public static async Task RunAsync(Func<Task> work, IRemoteTaskCompletionSource tcs = null)
        {
            var task = work();
            try
            {
                await task;
            }
            finally
            {
                RemoteTaskContinuation(task, tcs);
            }
        }
    }

    /// <summary>Measures how long work takes.</summary>
    public static class TimedExecution
    {
        public static TimeSpan Start(Action action)
        {
            var watch = Stopwatch.StartNew();
            action();
            return watch.Elapsed;
        }

        public static async Task<TimeSpan> StartAsync(Func<Task> action)
        {
            var watch = Stopwatch.StartNew();
            await action();
            return watch.Elapsed;
        }
    }
}
