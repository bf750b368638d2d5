/*
 * Exception for a checked-out file, whose Message is the fixed text below.
 */
using System;

namespace RallaVik.DMF.FileOperations
{
	class FileCheckedOutException : Exception
	{
		public override string Message => "File is checked out.";
	}
}
