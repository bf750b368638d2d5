/*
 * Sets the assembly version and declares an attribute whose string argument is ignored.
 */
using System;
using System.Reflection;

[ assembly : AssemblyVersion("6.0.0.0") ]

namespace NativeInterop
{
	class AssemblyInfoAttribute : Attribute
	{
		public AssemblyInfoAttribute( string str ){}
	}
}
