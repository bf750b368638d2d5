/*
 * Declares an exception type whose constructors only pass message and inner exception to
 * Exception.
 */
using System;

namespace RallaVik.DMF.Cache
{
    public class CacheException : Exception
    {
        public CacheException() { }

        public CacheException(string message) : base(message) {}

        public CacheException(string message, Exception innerException) : base(message, innerException) { }
    }
}
