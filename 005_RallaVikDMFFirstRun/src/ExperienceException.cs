/*
 * Exception type for the wizard with the usual three constructors: none, a message, or a message
 * with an inner exception, each passed to Exception.
 */
using System;

namespace RallaVik.DMF.FirstRun
{
    public class ExperienceException : Exception
    {
        public ExperienceException()
        {
        }

        public ExperienceException(string message)
            : base(message)
        {
        }

        public ExperienceException(string message, Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
