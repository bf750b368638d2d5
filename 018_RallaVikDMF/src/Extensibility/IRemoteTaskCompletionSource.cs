/*
 * COM dual interface that mirrors a task completion source. Task is the awaitable side, and the
 * Set methods end it as canceled, faulted or finished.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace RallaVik.DMF.Extensibility
{
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("31277842-9851-4255-8B1B-CC8FAC057B5D")]
    public interface IRemoteTaskCompletionSource
    {
        Task Task { get; }
        void SetCanceled();
        void SetException(Exception[] exception);

        void SetResult(object result);
    }
}
