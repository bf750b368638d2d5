/*
 * Completes a task across a remoting boundary: the object is marshalled by reference, the remote
 * side calls the IRemoteTaskCompletionSource members, and local code awaits Task, which is backed
 * by one TaskCompletionSource.
 */
using RallaVik.DMF.Extensibility;
using System;
using System.Threading.Tasks;

namespace RallaVik.DMF.WPFExtensions
{
    public class RemoteTaskCompletionSource<T> : MarshalByRefObject, IRemoteTaskCompletionSource
    {
        readonly TaskCompletionSource<T> _tcs = new TaskCompletionSource<T>();

        public RemoteTaskCompletionSource()
        {

        }

        /// <summary>
        /// Returning null gives the remoting object an unlimited lease, so the proxy stays valid
        /// however long the work takes.
        /// </summary>
        public override Object InitializeLifetimeService()
        {
            return null;
        }

        public Task<T> Task
        {
            get { return _tcs.Task; }
        }

        void IRemoteTaskCompletionSource.SetCanceled()
        {
            _tcs.SetCanceled();
        }

        void IRemoteTaskCompletionSource.SetException(Exception[] exception)
        {
            _tcs.SetException(exception);
        }

        /// <summary>
        /// The boxed result is cast to T, so a value of another type throws InvalidCastException;
        /// calling any of these setters on a task that has already completed throws
        /// InvalidOperationException.
        /// </summary>
        void IRemoteTaskCompletionSource.SetResult(Object result)
        {
            _tcs.SetResult((T)result);
        }

        Task IRemoteTaskCompletionSource.Task
        {
            get { return this.Task; }
        }
    }
}
