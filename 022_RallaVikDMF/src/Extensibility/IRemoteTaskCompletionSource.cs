using System;
using System.Runtime.InteropServices;
using System.Threading.Tasks;

namespace RallaVik.DMF.Extensibility
{
	/// <summary>
	/// This is required for being able to marshal the TaskCompletionSource<T>.Task property
	/// Its signature mirrors TaskCompletionSource<T>
	/// https://stackoverflow.com/questions/21851916/marshaling-a-task-t-across-an-ole-out-of-proc-boundary.
	/// </summary>
	[Guid("31277842-9851-4255-8B1B-CC8FAC057B5D"), ComVisible(true)]
	public interface IRemoteTaskCompletionSource
	{
		/// <summary>
		/// Mirrors TaskCompletionSource&lt;T&gt;.Task so the task can be exposed across the process
		/// boundary.
		/// </summary>
		Task Task { get;}

		void SetCanceled();
		/// <summary>
		/// Takes an array because a task can fault with several exceptions at once.
		/// </summary>
		void SetException(Exception[] exception);
		/// <summary>
		/// Typed as object so a result of any type can be passed through COM.
		/// </summary>
		void SetResult(object result);
	}
}
