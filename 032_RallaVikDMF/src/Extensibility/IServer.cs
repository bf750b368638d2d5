/*
 * Describes a server by its URI and subscriptions path, and raises property-change notifications.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
	[ComImport]
	[Guid("1D65C72D-5950-4971-BCC5-7EEE76E0B62A")]
	public interface IServer : INotifyPropertyChanged
	{
		Uri Path { get; }

		string SubscriptionsServerRelativePath { get; }

	}
}
