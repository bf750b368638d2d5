using System;

namespace RallaVik.DMF.Interop
{
	/// <summary>
	/// Generic exception class for RallaVik.DMF.Interop.
	/// </summary>
	public class DMFInteropException : System.Exception
	{
		/// <summary>
		/// Initializes an instance of the RallaVik.DMF.Interop.DMFInteropException class.
		/// </summary>
		/// <param name="message">A message containing the description of the error 
        /// encountered.</param>
		public DMFInteropException(string message) : base(message)
		{
		}

		/// <summary>
		///  Initializes an instance of the RallaVik.DMF.Interop.DMFInteropException class.
		/// </summary>
        /// <param name="message">A message containing the description of the error 
        /// encountered.</param>
		/// <param name="innerException">A System.Exception object containing the messages 
        /// of the underlying exception. Is usually null.</param>
		public DMFInteropException(string message, Exception innerException) : base(message, innerException)
		{
		}

		/// <summary>
		/// Initializes an instance of the RallaVik.DMF.Interop.DMFInteropException class.
		/// </summary>
		/// <param name="innerException">A System.Exception object containing the messages
        /// of the underlying exception. Is usually null.</param>
		public DMFInteropException(Exception innerException) : base("An exception has occurred in RallaVik.DMF.Interop.", innerException)
		{
		}
	}
}
