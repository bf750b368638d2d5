/*
 * Passes a completed Task<T>'s outcome to a remote completion source: a faulted task sends its
 * inner exceptions, a canceled task sends cancellation, and any other task sends its result.
 * Nothing happens when tcs is null. It is meant to run after the task has finished, because
 * reading Result on an unfinished task blocks until it completes.
 */
using System.Linq;
using System.Threading.Tasks;
using RallaVik.DMF.Office.Extensibility;

namespace RallaVik.DMF.Office
{
    public static class TaskUtility
    {
        public static void RemoteTaskContinuation<T>(Task<T> task, IRemoteTaskCompletionSource tcs)
        {
            if (tcs != null)
            {
                if (task.IsFaulted)
                {
                    tcs.SetException(task.Exception.InnerExceptions.ToArray());
                }
                else if (task.IsCanceled)
                {
                    tcs.SetCanceled();
                }
                else
                {
                    tcs.SetResult(task.Result);
                }
            }
        }
    }
}
