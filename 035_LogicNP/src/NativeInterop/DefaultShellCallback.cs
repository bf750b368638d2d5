/*
 * Implements IConnectionPoint with fixed results and no state: Attach zeroes the result slot when
 * one is given and returns 1, Connect returns 1, and Detach and Start return 0.
 */
using System;
using System.Runtime.InteropServices;

namespace NativeInterop
{
	internal class DefaultShellCallback : IConnectionPoint
	{
		public DefaultShellCallback()
		{
		}

		int IConnectionPoint.Attach( uint id, IntPtr param, IntPtr result )
		{
			if( result != IntPtr.Zero )
				Marshal.WriteInt32( result, 0 );
			return( 1 );
		}

		int IConnectionPoint.Detach( uint id )
		{
			return( 0 );
		}

		int IConnectionPoint.Start()
		{
			return( 0 );
		}

		int IConnectionPoint.Connect( ref IConnectionPoint target )
		{
			return( 1 );
		}
	}
}
