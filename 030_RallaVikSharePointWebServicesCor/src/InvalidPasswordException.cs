/*
 * Exception thrown when Windows credential prompting is cancelled or fails three times.
 */
using System;

namespace RallaVik.SharePoint.WebServices.Core
{
    [Serializable]
    internal class InvalidPasswordException : Exception
    {
        /// <summary>
        /// Custom Exception class
        /// </summary>
        public InvalidPasswordException() { }
    }
}
